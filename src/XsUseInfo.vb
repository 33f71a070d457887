Imports System.IO
Imports seaPosTableInfo
Imports DbFactory
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports ParaInfoClass
Imports GetWcfDataSet
Imports VipTableInfo
Imports ICCard_APP
Imports MIcrocodeTools_JSON_ZIP.JsonClass

''' <summary>
''' Holds the state of the sale in progress: the current quantity and keyed text, member balances
''' before and after, serial number, business date, receipt numbers and online payment ids. Changes
''' reach the UI only through the events below. Para and NowKey must be assigned before the
''' properties that read them are used.
''' </summary>
<Serializable()> _
Public Class XsUseInfo
    Public Delegate Sub XsslChangedEventHandler(ByVal nSl As Decimal)
    Public Delegate Sub DisplayTextChangedEventHandler(ByVal sText As String, ByVal oMode As ShowMode)
    Public Delegate Sub DebugShowEventHandler(ByVal sText As String, ByVal oMode As ShowMode)


    Public Event XsslChanged As XsslChangedEventHandler
    Public Event VipModeChanged(ByVal dMode As Boolean)

    Public Event E_Show_ICCardInfo(ByVal oIC As ICCard_APP.ICProperty)
    Public _CancKey As Integer = 0

    Public Sub show_ICCardInfo(ByVal oIC As ICCard_APP.ICProperty)
        RaiseEvent E_Show_ICCardInfo(oIC)
    End Sub
    ''' <summary>
    ''' 是否为VIP
    ''' </summary>
    ''' <remarks></remarks>
    Dim _isVip As Boolean = False
    ''' <summary>
    ''' Cleared by SetJzOk together with the two completion flags at the end of this class.
    ''' </summary>
    Public P_interNet_Pay = False
    Public Property isVip() As Boolean
        Get
            Return _isVip
        End Get
        Set(ByVal value As Boolean)
            _isVip = value
        End Set
    End Property

    ''' <summary>
    ''' The comparison goes through UCase, so it ignores case: "y", "Yes" and "true" all give True.
    ''' Any other text, including "0" and "N", gives False.
    ''' </summary>
    Public Function isTrue(ByVal sValue As String) As Boolean
        If UCase(sValue) = "Y" Then
            Return True
        ElseIf UCase(sValue) = "1" Then '可以设置为1或者0
            Return True
        ElseIf UCase(sValue) = "YES" Then
            Return True
        ElseIf UCase(sValue) = "TRUE" Then
            Return True
        ElseIf UCase(sValue) = "T" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 是否从能是VIP优惠
    ''' </summary>
    ''' <remarks></remarks>
    Dim _VipMode As Boolean = False
    ''' <summary>
    ''' The setter always rewrites haveVip and raises VipModeChanged, even when the value does not
    ''' change, so InitVip notifies listeners on every call.
    ''' </summary>
    Public Property VipMode() As Boolean
        Get
            Return _VipMode
        End Get
        Set(ByVal value As Boolean)
            _VipMode = value
            If value Then
                _haveVip = "刷卡"
            Else
                _haveVip = "没刷卡"
            End If
            RaiseEvent VipModeChanged(value)
        End Set
    End Property
    Dim _IC_Card_Mode As Boolean = False
    ''' <summary>
    ''' Unlike VipMode, this setter raises no event and leaves haveVip unchanged.
    ''' </summary>
    Public Property IC_Card_Mode() As Boolean
        Get
            Return _IC_Card_Mode
        End Get
        Set(ByVal value As Boolean)
            _IC_Card_Mode = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "32". LoadSale replaces it with the numeric value of the XpLen entry in Sale.Ini.
    ''' </summary>
    Dim _XpLen As String = "32"
    Public Property XpLen() As String
        Get
            Return _XpLen
        End Get
        Set(ByVal value As String)
            _XpLen = value
        End Set
    End Property
    Dim _SeekLsh As String = ""
    Public Property SeekLsh() As String
        Get
            Return _SeekLsh
        End Get
        Set(ByVal value As String)
            _SeekLsh = value
        End Set
    End Property

    Dim _Dcsm1 As String = ""
    Public Property Dcsm1() As String
        Get
            Return _Dcsm1
        End Get
        Set(ByVal value As String)
            _Dcsm1 = value
        End Set
    End Property
    Dim _Bzbz2 As String = "男"
    Public Property Bzbz2() As String
        Get
            Return _Bzbz2
        End Get
        Set(ByVal value As String)
            _Bzbz2 = value
        End Set
    End Property
    Dim _Dcsm2 As String = "晴天"
    Public Property Dcsm2() As String
        Get
            Return _Dcsm2
        End Get
        Set(ByVal value As String)
            _Dcsm2 = value
        End Set
    End Property

    ''' <summary>
    ''' 消费前的总次数
    ''' </summary>
    ''' <remarks></remarks>
    Dim _VipSycsQ As Decimal = 0
    Public Property VipSycsQ() As Decimal
        Get
            Return _VipSycsQ
        End Get
        Set(ByVal value As Decimal)
            _VipSycsQ = value
        End Set
    End Property
    Dim _VipSyjeQ As Decimal = 0
    Public Property VipSyjeQ() As Decimal
        Get
            Return _VipSyjeQ
        End Get
        Set(ByVal value As Decimal)
            _VipSyjeQ = value
        End Set
    End Property
    ''' <summary>
    ''' 初始积分金额,消费前VIP的积分
    ''' </summary>
    ''' <remarks></remarks>
    Dim _VipJfQ As Decimal = 0
    Public Property VipJfQ() As Decimal
        Get
            Return _VipJfQ
        End Get
        Set(ByVal value As Decimal)
            _VipJfQ = value
        End Set
    End Property
    ''' <summary>
    ''' 当前VIP积分-计算得到
    ''' </summary>
    ''' <remarks></remarks>
    Dim _VipNowJf As Decimal = 0
    Public Property VipNowJf() As Decimal
        Get
            Return _VipNowJf
        End Get
        Set(ByVal value As Decimal)
            _VipNowJf = value
        End Set
    End Property
    ''' <summary>
    ''' 当前积分+现有积分-初始积分
    ''' </summary>
    ''' <remarks></remarks>
    Dim _VipAllJf As Decimal = 0
    Public Property VipAllJf() As Decimal
        Get
            Return _VipAllJf
        End Get
        Set(ByVal value As Decimal)
            _VipAllJf = value
        End Set
    End Property
    Dim _VipSyje As Decimal = 0
    Public Property VipSyje() As Decimal
        Get
            Return _VipSyje
        End Get
        Set(ByVal value As Decimal)
            _VipSyje = value
        End Set
    End Property
    Dim _VipSycs As Decimal = 0
    Public Property VipSycs() As Decimal
        Get
            Return _VipSycs
        End Get
        Set(ByVal value As Decimal)
            _VipSycs = value
        End Set
    End Property

    Dim _haveVip As String = ""
    Public Property haveVip() As String
        Get
            Return _haveVip
        End Get
        Set(ByVal value As String)
            _haveVip = value
        End Set
    End Property


    Dim _VipCash As String = ""
    Public Property VipCash() As String
        Get
            Return _VipCash
        End Get
        Set(ByVal value As String)
            _VipCash = value
        End Set
    End Property

    ''' <summary>
    ''' Skj and Jqh both return Para.Skjno, so they always agree.
    ''' </summary>
    Public ReadOnly Property Skj() As String
        Get
            Return Para.Skjno.Value
        End Get
    End Property
    Public ReadOnly Property Jqh() As String
        Get
            Return Para.Skjno.Value
        End Get
    End Property
    ''' <summary>
    ''' Sky and SkyMc read from the object set through NowKey, so NowKey must be assigned first.
    ''' </summary>
    Public ReadOnly Property Sky() As String
        Get
            Return _NowSky.SkyId
        End Get
    End Property
    Public ReadOnly Property SkyMc() As String
        Get
            Return _NowSky.Skymc
        End Get
    End Property
    Public ReadOnly Property Sc() As String
        Get
            Return Para.Scno.Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as FpNow.
    ''' </summary>
    Public ReadOnly Property Fph() As String
        Get
            Return _FpNow
        End Get
    End Property


    ''' <summary>
    ''' A fresh GUID for each transaction. SetJzOk replaces it after each completed sale.
    ''' </summary>
    Dim _GuidString As String = System.Guid.NewGuid.ToString
    Public ReadOnly Property Guidstring() As String
        Get
            Return _GuidString
        End Get
    End Property
    ''' <summary>
    ''' Sale.Ini sits one folder above the application base. LoadSale, SaveLsh and JzOk share its
    ''' PosPara section for the business date, the serial number and XpLen.
    ''' </summary>
    Dim sSaleFile As String = Path.GetFullPath(AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "..\Sale.Ini")

    Dim _AliPay_OD As String = ""
    Public Property AliPay_OD() As String
        Get
            Return _AliPay_OD
        End Get
        Set(ByVal value As String)
            _AliPay_OD = value
        End Set
    End Property
    Dim _AliPay_TD As String = ""
    Public Property AliPay_TD() As String
        Get
            Return _AliPay_TD
        End Get
        Set(ByVal value As String)
            _AliPay_TD = value
        End Set
    End Property

    Dim _AliPay_UD As String = ""
    Public Property AliPay_UD() As String
        Get
            Return _AliPay_UD
        End Get
        Set(ByVal value As String)
            _AliPay_UD = value
        End Set
    End Property

    Dim _AliPay_BackOnlyid As String = ""
    Public Property AliPay_BackOnlyid() As String
        Get
            Return _AliPay_BackOnlyid
        End Get
        Set(ByVal value As String)
            _AliPay_BackOnlyid = value
        End Set
    End Property

    ''' <summary>
    ''' 获取销售数据可能存在的文件
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXsFile() As String()
        ' The fields are joined with underscores. For example, Sc 001, Skj 02, Sky 07 and Lsh
        ' 000015 give N_001_<Ny>_02_07_000015. Ny uses hyphens, so splitting on underscores in
        ' GetPathFromName yields exactly N, Sc, Ny, Skj, Sky and Lsh.
        Dim sSaleDataFileBase As String = "N_" + Sc + "_" + Ny + "_" + Skj + "_" + Sky + "_" + Lsh
        Dim sPath As String = ""
        Dim aryFile As New Generic.List(Of String)

        Dim sFile As String = ""
        ' Each of the three locations gets a free file name, returned in the order data, shared,
        ' back. The data and back folders use the deeper BACK layout and the shared folder the
        ' shorter one, and every folder is created if it is missing.
        sPath = GetPathFromName(Para.XsDataPath, sSaleDataFileBase, "BACK", True, True)
        sFile = GetUseFile(sPath, sSaleDataFileBase)
        aryFile.Add(sFile)

        sPath = GetPathFromName(Para.XsSharedPath, sSaleDataFileBase, "SHARED", True, True)
        sFile = GetUseFile(sPath, sSaleDataFileBase)
        aryFile.Add(sFile)

        sPath = GetPathFromName(Para.XsBackPath, sSaleDataFileBase, "BACK", True, True)
        sFile = GetUseFile(sPath, sSaleDataFileBase)
        aryFile.Add(sFile)
        Return aryFile.ToArray
    End Function

    ''' <summary>
    ''' 获取完整的路径
    ''' </summary>
    ''' <param name="sDataPath"></param>
    ''' <param name="sName"></param>
    ''' <param name="sMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPathFromName(ByVal sDataPath As String, ByVal sName As String, Optional ByVal sMode As String = "SHARED", Optional ByVal dGetFull As Boolean = False, Optional ByVal dCreateDir As Boolean = True) As String
        ' With the parts from the GetXsFile example, BACK mode gives 001\<Ny>\02\07\ and any other
        ' mode gives 001\02\. A name with fewer than five parts makes the indexing fail; the error
        ' is logged and an empty string is returned.
        If sName = "" Then Return ""
        Dim s As String = ""
        Dim asN As String() = sName.Split("_")
        Try
            If sMode = "BACK" Then
                '如果是BACK 
                s = asN(1) & "\" + asN(2) + "\" + asN(3) + "\" + asN(4) + "\"
            Else
                s = asN(1) + "\" + asN(3) + "\"
            End If
            ' Without dGetFull the path stays relative, and the directory is then created relative
            ' to the current directory.
            If dGetFull Then
                s = sDataPath + "\" + s
            End If
            If dCreateDir Then
                My.Computer.FileSystem.CreateDirectory(s)
            End If
            Return s
        Catch ex As Exception
            XsSetInfo.WriteError(ex, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' isPrint, isDisplay and isOpenBox read their switches through isTrue, so only the accepted
    ''' true spellings turn them on.
    ''' </summary>
    Public Function isPrint() As Boolean
        Return isTrue(Para.Print.Value)
    End Function
    Public Function isDisplay() As Boolean
        Return isTrue(Para.Ifshow.Value)
    End Function
    Public Function isOpenBox() As Boolean
        Return isTrue(Para.Open.Value)
    End Function

    ''' <summary>
    ''' 获取可用的保存程序的文件
    ''' </summary>
    ''' <param name="sPath"></param>
    ''' <param name="sId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetUseFile(ByVal sPath As String, ByVal sId As String) As String
        ' Returns the plain name if no file has it yet. Otherwise it tries name[1] up to name[n],
        ' with n from XsFileRepeatNum. For example, with n = 3 and both the plain name and [1]
        ' taken, name[2].Ini is returned. When all are taken, or n is 0 or less, Max.Ini in the
        ' same folder is returned, whether or not it already exists.
        Dim s As String = sPath + "\" + sId + ".Ini"
        If Not IO.File.Exists(s) Then
            Return s
        Else
            Dim n As Integer = Para.XsFileRepeatNum.Value
            Dim i As Integer
            For i = 1 To n
                s = sPath + "\" + sId + "[" + i.ToString + "].Ini"
                If Not IO.File.Exists(s) Then
                    Return s
                End If
            Next
            Return sPath + "\Max.Ini"
        End If
    End Function

    ''' <summary>
    ''' 保存到Ini消费的基本信息
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="sSection"></param>
    ''' <remarks></remarks>
    Public Sub SaveToFile(ByVal sFile As String, ByVal sSection As String)
        SaveOtherToFile(sFile, sSection)
    End Sub
    Private Sub SaveOtherToFile(ByVal sFile As String, ByVal sSection As String)
        ' Sky comes from NowKey, and Lsh comes through its formatted getter, so the saved serial
        ' number has the same width as in the file names from GetXsFile.
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "Sc", Para.Scno.Value)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "Ny", Ny)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "Skj", Para.Skjno.Value)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "Sky", NowKey.SkyId)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "Lsh", Lsh)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "FpFirst", FpFirst)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "FpNow", FpNow)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "FpLast", FpLast)

        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sSection, "IfSend", "N") '默认为N，表示未发送，等登录发送时，更改为Y
    End Sub


    ''' <summary>
    ''' 当前的 销售Key
    ''' </summary>
    ''' <remarks></remarks>
    Dim _NowSky As SkyCodeInfo
    Public Property NowKey() As SkyCodeInfo
        Get
            Return _NowSky
        End Get
        Set(ByVal value As SkyCodeInfo)
            _NowSky = value
        End Set
    End Property

    Dim _Tsxx As String = ""

    Public Property Tsxx() As String
        Get
            Return _Tsxx
        End Get
        Set(ByVal value As String)
            _Tsxx = value
        End Set
    End Property
    Public Event DisplayTextChanged As DisplayTextChangedEventHandler
    ''' <summary>
    ''' 显示与wcf交互的信息
    ''' </summary>
    ''' <remarks></remarks>
    Public Event DebugShow As DebugShowEventHandler
    ''' <summary>
    ''' The quantity applied to the next item. Every path that resets it uses 1.
    ''' </summary>
    Dim _Xssl As Decimal = 1
    Public Property Xssl() As Decimal
        Get
            Return _Xssl
        End Get
        Set(ByVal value As Decimal)
            ' The event fires only on a real change, and before the new value is stored, so
            ' handlers that read Xssl still see the old value. The setter always clears Text, even
            ' when the value is unchanged.
            If value <> _Xssl Then
                RaiseEvent XsslChanged(value)
            End If
            _Xssl = value
            Text = ""
        End Set
    End Property
    ''' <summary>
    ''' Sets the quantity silently: no XsslChanged event is raised and Text is kept.
    ''' </summary>
    Public Sub SetAutoSl(ByVal nSl As Decimal)
        _Xssl = nSl
    End Sub

    ''' <summary>
    ''' Turns the keyed Text into the quantity. Non-numeric input, zero or negative values, and
    ''' values above 99999 all fall back to 1 with a message; only the first two cases clear Text. A
    ''' valid value is rounded up to a whole number when this store is in the configured group list,
    ''' so 2.3 becomes 3. The event fires on every path.
    ''' </summary>
    Public Sub SetXssl()
        If IsNumeric(Me.Text) = False Then
            Me.Text = ""
            Me.DisplayText = "数量输入错误!!!设置为原数量:1.00"
            _Xssl = 1
            RaiseEvent XsslChanged(1)
        ElseIf Val(Me.Text) <= 0 Then
            Me.Text = ""
            Me.DisplayText = "设置为原数量:1.00"
            _Xssl = 1
            RaiseEvent XsslChanged(1)
        Else
            If Val(Me.Text) > 99999 Then
                Me.DisplayText = "销售数量不能大于99999!!重新设置为1.00"
                _Xssl = 1
                RaiseEvent XsslChanged(1)

            Else
                Dim sSetScString As String = ""
                Dim J2Zs_Must As Boolean = False : Dim JsValue As Decimal = 0
                ' The list is read from the setup file on every call, so edits take effect on the
                ' next entry. An empty entry skips the check and keeps fractions.
                sSetScString = smartOneLight.Tools.RIni(Para.WcfParaSetupFile, "销售数量控制", "数量必须设置为整数的门店组", "")
                '001|002|003|004
                If sSetScString <> "" Then
                    J2Zs_Must = smartOneLight.Tools.CheckScInList(sSetScString, Sc)
                End If
                JsValue = Val(Me.Text)
                If J2Zs_Must Then
                    ' Math.Ceiling rounds toward the next whole number, so 0.5 becomes 1 and 4.0
                    ' stays 4.
                    JsValue = Math.Ceiling(JsValue)
                End If
                _Xssl = JsValue
                Me.DisplayText = "设置数量:" + _Xssl.ToString
                RaiseEvent XsslChanged(_Xssl)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Resets the quantity to 1 for the next row and always raises XsslChanged, without clearing
    ''' Text.
    ''' </summary>
    Public Sub InitRow()
        _Xssl = 1
        RaiseEvent XsslChanged(_Xssl)
    End Sub
    ''' <summary>
    ''' InitVip also sets VipMode to False, which raises VipModeChanged and sets haveVip. InitIC_Vip
    ''' only clears IC_Card_Mode and raises no event.
    ''' </summary>
    Public Sub InitVip()
        InitVIpJe()
        VipMode = False
    End Sub
    Public Sub InitIC_Vip()
        InitVIpJe()
        IC_Card_Mode = False
    End Sub
    ''' <summary>
    ''' Writes the backing fields directly, so no events fire. isVip goes through its property,
    ''' which has no side effects.
    ''' </summary>
    Public Sub InitVIpJe()
        _VipAllJf = 0
        _VipJfQ = 0
        _VipNowJf = 0
        _VipSycs = 0
        _VipSycsQ = 0
        _VipSyjeQ = 0
        _VipSyje = 0
        isVip = False
    End Sub

    ''' <summary>
    ''' Finishes a transaction in this order: advance the serial number, clear member state, issue a
    ''' new GUID, persist the serial number, then clear the completion and online-payment flags. Lsh
    ''' is read through its formatted getter and parsed with Val, so a value such as 000015 stores
    ''' "16" in _Lsh.
    ''' </summary>
    Public Sub SetJzOk()
        Me.Lsh = (Val(Lsh) + 1).ToString
        InitVip()
        _GuidString = System.Guid.NewGuid.ToString
        SaveLsh()
        _Vip_Jz_Ok = False
        _IC_JZ_OK = False
        P_interNet_Pay = False
    End Sub
    ''' <summary>
    ''' Raw keyed input. SetXssl parses it, and the Xssl setter clears it.
    ''' </summary>
    Dim _Text As String = ""

    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
        End Set
    End Property
    Dim _Displaytext As String = ""
    ''' <summary>
    ''' The DisplayTextChanged and DebugShow events pass one of these modes. The two setters below
    ''' always pass Ts.
    ''' </summary>
    Public Enum ShowMode
        Sr
        Ts
        SystemTs
    End Enum
    Dim _ShowMode As ShowMode = ShowMode.Sr

    ''' <summary>
    ''' Every assignment raises DisplayTextChanged, even when the text is the same.
    ''' </summary>
    Public Property DisplayText() As String
        Get
            Return _Displaytext
        End Get
        Set(ByVal value As String)
            _Displaytext = value
            RaiseEvent DisplayTextChanged(value, ShowMode.Ts)

        End Set
    End Property

    Dim _DebugText As String

    Public Property DebugText() As String
        Get
            Return _DebugText
        End Get
        Set(ByVal value As String)
            _DebugText = value
            RaiseEvent DebugShow(value, ShowMode.Ts)

        End Set
    End Property

    ''' <summary>
    ''' The width comes from LshWs, with a floor of 6: a value of 4 or non-numeric text gives 6, and
    ''' 8 gives 8. _Lsh stores the unformatted number, and the getter passes it with "0" and the
    ''' width to AutoBh.
    ''' </summary>
    Dim _Lsh As String = "123"
    Public Property Lsh() As String
        Get
            Dim lshLen As Integer = 0
            lshLen = Val(Para.LshWs.Value)
            If lshLen <= 6 Then lshLen = 6
            Return MicrocodeShared.MicrocodeStrIoClass.GetS.AutoBh(_Lsh, "0", lshLen)
        End Get
        Set(ByVal value As String)
            _Lsh = value
        End Set
    End Property
    ''' <summary>
    ''' The business date as yyyy-MM-dd, starting as today. LoadSale and JzOk replace it. NyMonth
    ''' takes its first seven characters, the yyyy-MM part.
    ''' </summary>
    Dim _Ny As String = Format(Date.Now, "yyyy-MM-dd")
    Public Property Ny() As String
        Get
            Return _Ny
        End Get
        Set(ByVal value As String)
            _Ny = value
        End Set
    End Property
    Public ReadOnly Property NyMonth() As String
        Get
            Return Mid(Ny, 1, 7)
        End Get
    End Property

    Dim _FpFirst As String = "0"
    ''' <summary>
    ''' Must be assigned before Skj, Sc, Lsh, GetXsFile, SetXssl or the isPrint, isDisplay and
    ''' isOpenBox switches are used, because they all read it.
    ''' </summary>
    Public Para As ParaInfo
    Public Property FpFirst() As String
        Get
            Return _FpFirst
        End Get
        Set(ByVal value As String)
            _FpFirst = value
        End Set
    End Property

    Dim _FpNow As String = "0"
    Public Property FpNow() As String
        Get
            Return _FpNow
        End Get
        Set(ByVal value As String)
            _FpNow = value
        End Set
    End Property

    Dim _FpLast As String = "0"
    Public Property FpLast() As String
        Get
            Return _FpLast
        End Get
        Set(ByVal value As String)
            _FpLast = value
        End Set
    End Property
    ''' <summary>
    ''' Missing entries default to today, 1 and 32. Val keeps only the leading number, so a lsh
    ''' entry of "abc" loads as "0".
    ''' </summary>
    Sub LoadSale()
        _Ny = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(sSaleFile, "PosPara", "jzrq", Format(Date.Now, "yyyy-MM-dd"))
        _Lsh = Val(MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(sSaleFile, "PosPara", "lsh", "1")).ToString()
        _XpLen = Val(MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(sSaleFile, "PosPara", "XpLen", "32")).ToString()
    End Sub
    ''' <summary>
    ''' Saves the unformatted _Lsh, which LoadSale reads back through Val.
    ''' </summary>
    Sub SaveLsh()
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sSaleFile, "PosPara", "lsh", _Lsh)
    End Sub
    ''' <summary>
    ''' Stores the new business date and resets the saved serial number to 1, then updates Ny; _Lsh
    ''' in memory is left unchanged. If a write fails, a message box is shown and Ny keeps its old
    ''' value. A jzrq value that was already written stays in the file.
    ''' </summary>
    Sub JzOk(ByVal sNy As String)
        Try
            MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sSaleFile, "PosPara", "jzrq", sNy)
            MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sSaleFile, "PosPara", "lsh", "1")
            Ny = sNy
        Catch ex As Exception
            MsgBox("结账失败!!请重试")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' 确定vip或者IC卡的结账是否已经完成
    ''' </summary>
    ''' <remarks></remarks>
    Public _Vip_Jz_Ok As Boolean = False
    Public _IC_JZ_OK As Boolean = False
End Class
