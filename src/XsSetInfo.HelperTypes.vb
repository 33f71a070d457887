Imports System.Data.SqlClient

Imports System.Speech.Synthesis
Imports GetWcfDataSet.GetWcfDataSet
Partial Public Class XsSetInfo
    Implements IDisposable


#Region "支持分页结构"
    Private Partial Class XpointList
        Implements IDisposable
        '添加一个
        Private Sub AddItems(ByVal oCx As seaPosTableInfo.Cx1Selected)
            ' The lookup is a linear scan for an exact sSpno match. On a hit, a new XpointItem is
            ' appended to that code's list, with the promotion's nMoney as nJg and nXpoint as
            ' xPoint, and the method returns, so a repeated code never gets a second group.
            ' Example: adding codes A, B, A gives two groups, A with two items and B with one.
            Dim oItem As XpointItem = Nothing
            Dim oSp As XpointSpnoList = Nothing
            For Each oSp In Items
                If oSp.sSpno = oCx.sSpno Then
                    oItem = New XsSetInfo.XpointItem
                    oItem.nJg = oCx.nMoney
                    oItem.xPoint = oCx.nXpoint
                    oSp.Items.Add(oItem)
                    Exit Sub
                End If
            Next


            ' Reached only when no existing group matched. The XpointSpnoList constructor has
            ' already created the new group's item list, so the Add below needs no extra setup.
            oSp = New XpointSpnoList
            oSp.sSpno = oCx.sSpno

            '列表中没有该商品编号,所以新增一行
            oItem = New XsSetInfo.XpointItem
            oItem.nJg = oCx.nMoney
            oItem.xPoint = oCx.nXpoint
            oSp.Items.Add(oItem)

            ' New groups go on the end, so groups stay in first-seen order.
            Me.Items.Add(oSp)

        End Sub
#Region " IDisposable Support "
        ' 检测冗余的调用

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The disposedValue flag makes repeated Dispose calls do nothing after the first. The
            ' list is cleared only on the explicit Dispose path, where disposing is True.
            If Not Me.disposedValue Then
                If disposing Then
                    Me.Items.Clear()
                End If
            End If
            Me.disposedValue = True
        End Sub

        '添加此代码是为了正确实现处置模式。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' 不要更改此代码。将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
            Dispose(True)
            ' Explicit disposal has already done all the cleanup, so finalization is suppressed.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' One product code's group. Its item list is created in the constructor, so it starts empty
    ''' rather than Nothing.
    ''' </summary>
    Private Class XpointSpnoList
        Public sSpno As String
        Public Items As List(Of XpointItem)
        Public Sub New()
            Me.Items = New List(Of XpointItem)
        End Sub

    End Class

    ''' <summary>
    ''' All three amounts start at zero. AddItems sets only xPoint and nJg, so nJe stays zero for
    ''' items added there.
    ''' </summary>
    Private Class XpointItem
        Public xPoint As Decimal
        Public nJg As Decimal
        Public nJe As Decimal
        Public Sub New()
            xPoint = 0
            nJg = 0
            nJe = 0
        End Sub
    End Class

    ''' <summary>
    ''' 记录每个输入的商品信息,已选中的数量,原来的数量,折扣率,销售金额,销售数量
    ''' </summary>
    ''' <remarks></remarks>
    Private Class GetSpClass
        ''' <summary>
        ''' Per-product state for one entered product. dRow holds the looked-up product row, which
        ''' the functions below read through its spsx and spgg columns. The constructor sets both
        ''' flags to False, every amount to zero and every text field to an empty string.
        ''' </summary>
        Public TmC As Boolean
        Public Tmz As Boolean
        Public dRow As DataRow
        Public nDySl As Decimal
        Public nYh As Decimal
        Public nXsje As Decimal
        Public nXssl As Decimal
        Public tmz_mc As String
        Public tmz_spgg As String
        Public tmz_dw As String
        Public Sub New()
            TmC = False
            Tmz = False
            dRow = Nothing
            nDySl = 0
            nYh = 0
            nXsje = 0
            nXssl = 0
            tmz_mc = ""
            tmz_spgg = ""
            tmz_dw = ""
        End Sub
        ''' <summary>
        ''' Returns an empty string both when no row is attached and when spsx is DBNull, so callers
        ''' never receive Nothing.
        ''' </summary>
        Public Function getSpSx() As String
            If dRow Is Nothing Then Return ""
            If IsDBNull(dRow.Item("spsx")) Then Return ""
            Return dRow.Item("spsx").ToString
        End Function
        ''' <summary>
        ''' True only when a row is attached and its spgg value, trimmed of surrounding whitespace,
        ''' equals 散货 exactly. A DBNull spgg becomes an empty string through ToString, so it gives
        ''' False.
        ''' </summary>
        Public Function is_SanHuo() As Boolean
            If dRow Is Nothing Then Return False
            Dim sSpgg As String = ""
            sSpgg = dRow.Item("spgg").ToString
            If (sSpgg.Trim = "散货") Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
#End Region

#Region "枚举"
    ''' <summary>
    ''' Each member has an explicit Integer value, so its number stays fixed wherever the value is
    ''' stored or compared as an Integer.
    ''' </summary>
    Public Enum AppVer As Integer
        Chain = 0
        Lite = 1
        Self_Sale = 2
    End Enum

    ''' <summary>
    ''' Two screen states, 0 and 1. XsModeChangedEventHandler passes one of these together with a
    ''' separate string mode.
    ''' </summary>
    Public Enum UiMode As Integer
        SaleMode = 0
        JzMode = 1
    End Enum
    ''' <summary>XsMode as an Integer, as VOU_Class compares it: 销售单 is UiMode.SaleMode.</summary>
    Public Enum XsModeType As Integer
        销售单 = 0
    End Enum

    ''' <summary>
    ''' Values 0 to 2. RightModeChangedEventHandler hands the chosen member to its handler.
    ''' </summary>
    Public Enum _RightMode As Integer
        CX = 0
        Para = 1
        XX = 2
    End Enum
#End Region

#Region "委托"
    ''' <summary>
    ''' dSet is passed ByRef, so a handler may assign a different DataSet and the caller then holds
    ''' that new reference.
    ''' </summary>
    Public Delegate Sub DD_ShowVipJfDh(ByVal sVipInfo As String(), ByRef dSet As DataSet)

    ''' <summary>
    ''' 获取券类商品听用种类
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Delegate Function D_GetCardId(ByVal sSaleMode As String) As String()

    Public Delegate Function D_GetPassWord(ByVal sTitle As String) As String

    ''' <summary>
    ''' 获取平台价格信息
    ''' </summary>
    ''' <param name="dSpDataRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Delegate Function D_getPlatformValueBySpxx(ByVal dSpDataRow As DataRow) As DZCdata

    ''' <summary>
    ''' Most notifications from here on pass only a string sMode, so each handler must interpret
    ''' that string itself.
    ''' </summary>
    Public Delegate Sub EAllStateBeginChangeEventHandler(ByVal sMode As String)
    Public Delegate Sub EAllStateBeginDeleteEventHandler(ByVal sMode As String)
    Public Delegate Sub EAllStateEndChangeEventHandler(ByVal sMode As String)
    Public Delegate Sub EAllStateEndDeleteEventHandler(ByVal sMode As String)
    Public Delegate Sub EBeginChangeEventHandler(ByVal sMode As String)
    Public Delegate Sub EClearXjEventHandler()
    ''' <summary>
    ''' Sends the promotion item together with two integers, iNow and iAll, and the dbIsOpened flag
    ''' in a single call.
    ''' </summary>
    Public Delegate Sub ECxAddedEventHandler(ByVal oCx As CxCritical.Critical, ByVal iNow As Integer, ByVal iAll As Integer, ByVal dbIsOpened As Boolean)
    Public Delegate Sub ECxChangedEventHandler(ByVal oCx As CxCritical.Critical)
    Public Delegate Sub ECxClearEventHandler()
    Public Delegate Sub ECxDeletedEventHandler(ByVal oCx As CxCritical.Critical)
    Public Delegate Sub ECxHavedEventHandler(ByVal oCx As CxCritical.Critical)
    Public Delegate Sub ECxMakeCxslAfterEventHandler()
    Public Delegate Sub ECxShowEndEventHandler()
    Public Delegate Sub ECxStartEventHandler()
    Public Delegate Sub EDeleteAllXsFkEventHandler(ByVal sMode As String)
    Public Delegate Sub EEndChangeEventHandler(ByVal sMode As String)
    Public Delegate Sub EFkFsChangeEventHandler(ByVal oXsFkItem As XsfkItemInfo)
    Public Delegate Sub EHideXjZkEventHandler()
    Public Delegate Sub EJzOkEventHandler(ByVal sMode As String)
    Public Delegate Sub ELoadXsItemAllEventHandler(ByVal sMode As String)
    Public Delegate Sub EShowXjZkEventHandler()
    Public Delegate Sub ESpeedEventHandler(ByVal sMode As String, ByVal sValue As String)
    Public Delegate Sub EXjZkBeginChangeEventHandler()
    ''' <summary>
    ''' This delete handler takes the affected XjZkItemInfo first and the mode second, while
    ''' EXjZkEndChangeEventHandler takes the mode first. Check the argument order when wiring these
    ''' handlers.
    ''' </summary>
    Public Delegate Sub EXjZkBeginDeleteedEventHandler(ByVal oDeleteXj As XjZkItemInfo, ByVal sMode As String)
    Public Delegate Sub EXjZkEndChangeEventHandler(ByVal sMode As String, ByVal oChangeXj As XjZkItemInfo)
    Public Delegate Sub EXjZkEndDeleteedEventHandler(ByVal oDeleteXj As XjZkItemInfo, ByVal sMode As String)
    Public Delegate Sub E_DoReportsEventHandler(ByVal sReportId As String)
    Public Delegate Sub FBeginChangeEventHandler(ByVal sMode As String)
    Public Delegate Sub FEndChangeEventHandler(ByVal sMode As String)
    ''' <summary>
    ''' Passes a Boolean and a member id string, rather than a mode string, to the handler.
    ''' </summary>
    Public Delegate Sub JzErrorEventHandler(ByVal dVip As Boolean, ByVal sVipOnlyid As String)
    Public Delegate Sub RightModeChangedEventHandler(ByVal oRightMode As XsSetInfo._RightMode)
    Public Delegate Sub SetGlobalCxValueEventHandler(ByVal oGItem As GlobalSaleItem)
    Public Delegate Sub ShowMustEventHandler(ByVal sShow As String)
    ''' <summary>
    ''' This variant carries an ICCard_APP.ICProperty. The variant below carries an XsCardItemInfo
    ''' instead, and both also pass the XsSetInfo instance.
    ''' </summary>
    Public Delegate Sub ShowSeekICVipEventHandler(ByVal sBz As String, ByVal sShow As String, ByVal oIC As ICCard_APP.ICProperty, ByVal oxsSet As XsSetInfo)
    Public Delegate Sub ShowSeekVipEventHandler(ByVal sBz As String, ByVal sShow As String, ByVal oCardItem As XsCardItemInfo, ByVal oXsSet As XsSetInfo)
    Public Delegate Sub ShowVipFormEventHandler(ByVal sTitle As String, ByVal sShow As String, ByVal sMode As String, ByVal dClose As Boolean)
    Public Delegate Sub ShowVipFormFixEventHandler(ByVal sTitle As String, ByVal sShow As String, ByVal sMode As String, ByVal dClose As Boolean)
    Public Delegate Sub XsFkItemAddedEventHandler(ByVal oXsFkItem As XsfkItemInfo)
    Public Delegate Sub XsFkItemDeletedEventHandler(ByVal sMode As String)
    Public Delegate Sub XsFkToXsEventHandler()
    Public Delegate Sub XsItemAddedEventHandler(ByVal oXsItem As XsItemInfo)
    Public Delegate Sub XsItemDeletedEventHandler(ByVal sMode As String)
    Public Delegate Sub XsModeChangedEventHandler(ByVal oMode As XsSetInfo.UiMode, ByVal sJzMode As String)
    ''' <summary>
    ''' Unlike XsItemDeletedEventHandler, which passes only a mode, this one also passes the removed
    ''' XsItemInfo.
    ''' </summary>
    Public Delegate Sub XsOtherItemDeletedEventHandler(ByVal oDel As XsItemInfo, ByVal sMode As String)
    Public Delegate Sub XsToXsfkEventHandler()
    Public Delegate Sub _ClearMeEventHandler(ByVal sClear As String)
#End Region

#Region "其他"
    ''' <summary>
    ''' Declared outside the callback region, but it is still nested in XsSetInfo, so code elsewhere
    ''' refers to it as XsSetInfo.LshSeekFormEventHandler.
    ''' </summary>
    Public Delegate Sub LshSeekFormEventHandler(ByVal oLshSeek As LshSeekClass)
#End Region

End Class
