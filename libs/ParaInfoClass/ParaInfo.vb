Imports System.IO

Namespace ParaInfoClass

    ''' <summary>One setting: its text is in Value. The engine finds settings by reflection and
    ''' uses only properties whose type is exactly ParaItem for its templates.</summary>
    Public Class ParaItem
        Public Property Value As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal sValue As String)
            Value = sValue
        End Sub

        ' A template that prints the setting ({Para.Name}) prints its text.
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    ''' <summary>
    ''' A setting the engine reads straight as Boolean. A loader that sets it as a ParaItem gives its
    ''' text ("True"/"False"); read through this type, Value is that text as a Boolean.
    ''' </summary>
    Public Class ParaBoolItem
        Inherits ParaItem

        Public Sub New(ByVal sValue As String)
            MyBase.New(sValue)
        End Sub

        Public Shadows Property Value As Boolean
            Get
                Return CBool(MyBase.Value)
            End Get
            Set(ByVal bValue As Boolean)
                MyBase.Value = bValue.ToString
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The till's settings (XsUseInfo.Para). Each default is the value of a plain cash sale on one
    ''' till: no printer, display, drawer, scale, card reader or outside payment; every sale check
    ''' off ("N"); no passwords. The caller may set each one. Yes/no settings read through isTrue
    ''' take Y/N; VipThCanUse, VipUseJFTs and vipScanMode are read straight as Boolean, so they take
    ''' True/False (ParaBoolItem). Every property holds a value (never Nothing), because the engine
    ''' walks them all by reflection. Paths default to files and folders under the program's own folder.
    ''' </summary>
    Public Class ParaInfo
        Private Shared ReadOnly sBase As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)

        ' Plain values.
        Public Property SpTableName As String = "sc0"
        Public Property isLite As Boolean = False
        Public Property WcfSetupPath As String = sBase
        Public Property WcfParaSetupFile As String = Path.Combine(sBase, "parasetup.Ini")
        Public Property WcfSetupFile As String = Path.Combine(sBase, "WcfSetup.Ini")
        Public Property XsDataPath As String = Path.Combine(sBase, "XsData")
        Public Property XsSharedPath As String = Path.Combine(sBase, "XsShared")
        Public Property XsBackPath As String = Path.Combine(sBase, "XsBack")

        ' Store, till and receipt numbers.
        Public Property Scno As New ParaItem("0001")
        Public Property Skjno As New ParaItem("01")
        Public Property Skjid As New ParaItem("")
        Public Property LshWs As New ParaItem("6")
        Public Property JzMode As New ParaItem("")
        Public Property XlMode As New ParaItem("0")
        Public Property maxNumeric As New ParaItem("99999")
        Public Property XsFileRepeatNum As New ParaItem("10")
        Public Property XsStateMFiledList As New ParaItem("")

        ' Devices and what the till does at checkout.
        Public Property Xsxj As New ParaItem("N")
        Public Property Print As New ParaItem("N")
        Public Property Ifshow As New ParaItem("N")
        Public Property Open As New ParaItem("N")
        Public Property MustJzOpenBox As New ParaItem("N")
        Public Property InterNet_Pay_OpenBox As New ParaItem("N")
        Public Property usePrintAid As New ParaItem("N")
        Public Property reSetPrintXsdj As New ParaItem("N")
        Public Property ShowYhInfo As New ParaItem("")

        ' Price checks.
        Public Property zeroSale As New ParaItem("N")
        Public Property xyJhjSale As New ParaItem("N")
        Public Property dyJhjSale As New ParaItem("N")
        Public Property xyPsjSale As New ParaItem("N")
        Public Property dyPsjSale As New ParaItem("N")
        Public Property pfjXyJhjSale As New ParaItem("N")
        Public Property pfjDyJhjSale As New ParaItem("N")
        Public Property hyjXyJhjSale As New ParaItem("N")
        Public Property hyjDyJhjSale As New ParaItem("N")
        Public Property Yh_if_not_can_below_xsje As New ParaItem("N")

        ' Passwords ("" = none asked).
        Public Property Thpassword As New ParaItem("")
        Public Property Scancel As New ParaItem("")
        Public Property PfjPassword As New ParaItem("")
        Public Property zsPassword As New ParaItem("")

        ' Weighing platform and scale labels (Tlen 0: no scale labels).
        Public Property platform As New ParaItem("不启用")
        Public Property Tlen As New ParaItem("0")
        Public Property Tsign As New ParaItem("")
        Public Property Tstart As New ParaItem("3")
        Public Property Tend As New ParaItem("5")
        Public Property Tjstart As New ParaItem("8")
        Public Property Tjend As New ParaItem("5")
        Public Property Ts18 As New ParaItem("N")
        Public Property TSstart As New ParaItem("8")
        Public Property TSend As New ParaItem("5")

        ' IC card reader.
        Public Property ICCardType As New ParaItem("不启用")
        Public Property ICCardPassword As New ParaItem("")
        Public Property ICCardPort As New ParaItem("")
        Public Property ICCardQyId As New ParaItem("")

        ' Face pay terminal.
        Public Property FacePay_use As New ParaItem("N")
        Public Property FacePay_Com As New ParaItem("")
        Public Property Facepay_BaudRate As New ParaItem("9600")
        Public Property Facepay_timeout As New ParaItem("60")
        Public Property Facepay_sacn_Use As New ParaItem("N")

        ' Tenders and members.
        Public Property alipay_no_bz As New ParaItem("")
        Public Property Xyk_Interface As New ParaItem("")
        Public Property User1 As New ParaItem("")
        Public Property User2 As New ParaItem("")
        Public Property User3 As New ParaItem("")
        Public Property User4 As New ParaItem("")
        Public Property User5 As New ParaItem("")
        Public Property User6 As New ParaItem("")
        Public Property User7 As New ParaItem("")
        Public Property User8 As New ParaItem("")
        Public Property User9 As New ParaItem("")
        Public Property VipScanStyle As New ParaItem("")
        Public Property VipThCanUse As New ParaBoolItem("False")
        Public Property VipUseJFTs As New ParaBoolItem("False")
        Public Property vipScanMode As New ParaBoolItem("False")
    End Class
End Namespace
