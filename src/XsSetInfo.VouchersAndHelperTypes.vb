Imports System.Text
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Xml
Imports smartOneLight
Imports WeiXinPayClass
Imports System.Math
Imports ZipDbClass

Partial Public Class XsSetInfo
    Implements IDisposable
    ''' <summary>
    ''' 进行券支付
    ''' </summary>
    ''' <param name="oXsfk"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function vouchers_Pay(ByVal oXsfk As seaPosTableInfo.xsfkInfo) As String
        ' Sends a comma-joined VOU_PAY request and returns the service's reply text unchanged.
        ' An empty string means no reply arrived, so callers can tell a network failure from a
        ' rejection message.
        Dim dtx As String = ""
        dtx = oXsfk.fkxx.value
        Dim ReDayString As Byte() = Nothing
        Dim Redstring As String = ""
        Dim x As GetWcfDataSet.AccWcfData = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        XsUse.DisplayText = "正在进行代金券支付..."
        ' Field order is till, cashier, voucher text from fkxx, Ny, date, time, client info,
        ' amount, serial number and onlyid. Values are joined without escaping, so none of
        ' them may contain a comma.
        Redstring = "VOU_PAY," & XsUse.Sc & "," & XsUse.Skj & "," & XsUse.Sky & ","
        Redstring = Redstring & dtx & "," & XsUse.Ny & "," & Format(Date.Now, "yyyy-MM-dd") & "," & Format(Date.Now, "HH:mm:ss") & ","
        ' Client info is requested with "|" as its inner separator so that it stays inside a
        ' single comma-delimited field.
        Redstring = Redstring & NetTools.getClientInfo("", "", "|") & ","
        Redstring = Redstring & oXsfk.fkje.ToString & ","
        Redstring = Redstring & oXsfk.lsh.ToString & ","
        Redstring = Redstring & oXsfk.onlyid.ToString
        RaiseEvent ShowVipForm("代金券支付", "正在进行【代金券支付】请稍后...(20秒后超时.)", "", False)
        ' GetSeekZVip returns the raw reply bytes, or Nothing when there is no answer, and the
        ' next check treats Nothing as a network error.
        ReDayString = x.GetSeekZVip("VOU_PAY", Redstring, "vou", "vou", "vou", "vou")
        RaiseEvent ShowVipForm("代金券支付", "正在进行【代金券支付】请稍后....", "", True)
        If ReDayString Is Nothing = True Then
            XsUse.DisplayText = "使用【代金券支付】出现问题.无法连接服务器.网络错误!"
            vouchers_Pay = ""
            Exit Function
        End If
        ' The bytes are decoded with the system ANSI code page (Encoding.Default), so the
        ' service has to answer in that same code page for the Chinese message text to read
        ' correctly.
        Dim ReString As String = System.Text.Encoding.Default.GetString(ReDayString)
        ' An "FF" reply, in any letter case, shows a network message but is still returned as
        ' is rather than as an empty string, so the caller has to check for it.
        If UCase(ReString) = "FF" Then
            Call WeiXinTools.showMessage("由于【网络原因】完成代金券支付业务。", 7, "代金券", System.Drawing.ContentAlignment.MiddleCenter)
            Return ReString
        End If
        ' Any reply without the "OK:" prefix is shown to the cashier and returned. An "OK:…"
        ' reply falls through silently, so the caller detects success by that prefix.
        If Mid(ReString, 1, 3) <> "OK:" Then
            Call WeiXinTools.showMessage(ReString, 8, "代金券", System.Drawing.ContentAlignment.MiddleCenter)
            Return ReString
        End If
        Return ReString
    End Function
    ''' <summary>
    ''' 进行批量撤销，撤销一批活动
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function vouchers_Canc_PL() As String
        ' Cancels every voucher id that Vou_Item lists in a single service call. The local
        ' data is cleared only when the service answers exactly "OK".
        Dim ReDayString As Byte() = Nothing
        Dim ReString As String = "OK"
        Dim RedString As String = ""
        Dim nVou_ID_List As String = ""
        nVou_ID_List = Vou_Item.get_Vou_Id_List()
        ' An empty or whitespace-only id list returns "OK" without contacting the service, so
        ' an empty batch counts as success.
        If nVou_ID_List.Trim = "" Then Return "OK"
        Dim x As GetWcfDataSet.AccWcfData = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        XsUse.DisplayText = "正在查询活动内容..."
        ' The voucher field carries the literal PL and the amount field is 0. The ids
        ' themselves travel separately as the last argument of GetSeekZVip.
        RedString = "SEEK_VOU," & XsUse.Sc & "," & XsUse.Skj & "," & XsUse.Sky & ",PL," & XsUse.Ny & "," & Format(Date.Now, "yyyy-MM-dd") & "," & Format(Date.Now, "HH:mm:ss") & "," & NetTools.getClientInfo("", "", "|") & ",0"
        RaiseEvent ShowVipForm("【批量撤销活动】", "正在请求【撤销活动】请稍后...(20秒后超时.)", "", False)
        ' Unlike the single cancel, which passes "vou" in this position, this call passes the
        ' id list here.
        ReDayString = x.GetSeekZVip("AD_CANC_USE_PL", RedString, "vou", "vou", "vou", nVou_ID_List)
        RaiseEvent ShowVipForm("【批量撤销活动】", "正在请求【撤销活动内容】....", "", True)
        If ReDayString Is Nothing = True Then
            Call WeiXinTools.showMessage("进行【撤销活动】出现问题。数据返回Nothing", 7, "【活动】", System.Drawing.ContentAlignment.MiddleCenter)
            XsUse.DisplayText = "【撤销活动】出现问题,数据返回Nothing"
            vouchers_Canc_PL = ""
            Exit Function
        End If
        ReString = System.Text.Encoding.Default.GetString(ReDayString)

        ' The comparison is exact, so any other reply, even "ok" or "OK:" followed by text,
        ' counts as a refusal and leaves Vou_Item untouched.
        If ReString <> "OK" Then
            RaiseEvent ShowVipFormFix("【活动】", ReString, "SHOW", False)
            Return ReString
        End If
        ' Removes the same id list that was sent, and only after the server confirms, which
        ' keeps the local voucher data in step with the server.
        Vou_Item.Canc_Vou_Data_PL(nVou_ID_List)
        Return "OK"
    End Function
    ''' <summary>
    ''' 撤销券id
    ''' </summary>
    ''' <param name="svouchers_id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function vouchers_Canc(ByVal svouchers_id As String) As String
        ' Single-voucher counterpart of vouchers_Canc_PL: the id goes into the request's
        ' voucher field instead of PL.
        Dim ReDayString As Byte() = Nothing
        Dim ReString As String = "OK"
        Dim RedString As String = ""
        Dim x As GetWcfDataSet.AccWcfData = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        XsUse.DisplayText = "正在查询活动内容..."
        RedString = "SEEK_VOU," & XsUse.Sc & "," & XsUse.Skj & "," & XsUse.Sky & "," & svouchers_id & "," & XsUse.Ny & "," & Format(Date.Now, "yyyy-MM-dd") & "," & Format(Date.Now, "HH:mm:ss") & "," & NetTools.getClientInfo("", "", "|") & ",0"
        RaiseEvent ShowVipForm("【撤销活动】", "正在请求【撤销活动】请稍后...(20秒后超时.)", "", False)
        ReDayString = x.GetSeekZVip("AD_CANC_USE", RedString, "vou", "vou", "vou", "vou")
        RaiseEvent ShowVipForm("【撤销活动】", "正在请求【撤销活动内容】....", "", True)
        If ReDayString Is Nothing = True Then
            Call WeiXinTools.showMessage("进行【撤销活动】出现问题。数据返回Nothing", 7, "【活动】", System.Drawing.ContentAlignment.MiddleCenter)
            XsUse.DisplayText = "【撤销活动】出现问题,数据返回Nothing"
            vouchers_Canc = ""
            Exit Function
        End If
        ReString = System.Text.Encoding.Default.GetString(ReDayString)

        ' Only an exact "OK" counts as success; every other reply is shown and returned, and
        ' the local voucher stays in Vou_Item.
        If ReString <> "OK" Then
            RaiseEvent ShowVipFormFix("【活动】", ReString, "SHOW", False)
            Return ReString
        End If
        ' The voucher is dropped locally only after the server has accepted the cancellation.
        Vou_Item.Canc_Vou_Data(svouchers_id)
        Return "OK"
    End Function
    ''' <summary>
    '''  提取券信息. 
    ''' </summary>
    ''' <param name="svouchers_id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function vouchers_get(ByVal svouchers_id As String) As String
        ' Looks up a voucher. The reply is either short status text or a compressed DataSet,
        ' which is loaded into Vou_Item.
        Dim ds As DataSet = Nothing
        Dim ReDayString As Byte() = Nothing
        Dim ReString As String = "OK"
        Dim RedString As String = ""
        Dim slast_fans As String = ""
        Dim sLast_Pid_VouId As String = ""
        Dim dJianCha As Boolean = False
        Dim x As GetWcfDataSet.AccWcfData = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        ' The last fans id and the last pid/voucher id are read only when Vou_Item exists;
        ' otherwise those two trailing request fields are sent empty.
        If Vou_Item IsNot Nothing Then
            slast_fans = Vou_Item.get_Last_fans_id()
            sLast_Pid_VouId = Vou_Item.get_Last_Pid_VouId()
        End If
        XsUse.DisplayText = "正在查询活动内容..."
        ' Besides the cancel-style fields, the request carries the current sale total from
        ' Hjje in XS mode, followed by the two last ids.
        RedString = "SEEK_VOU," & XsUse.Sc & "," & XsUse.Skj & "," & XsUse.Sky & "," & svouchers_id & "," & XsUse.Ny & "," & Format(Date.Now, "yyyy-MM-dd") & "," & Format(Date.Now, "HH:mm:ss") & "," & NetTools.getClientInfo("", "", "|") + "," + Hjje(XsSetInfo.HjMode.XS).ToString + "," + slast_fans + "," + sLast_Pid_VouId

        RaiseEvent ShowVipForm("【活动】", "正在检测【活动内容】请稍后...(20秒后超时.)", "", False)
        ReDayString = x.GetSeekZVip("vouchers_get", RedString, "vou", "vou", "vou", "vou")

        RaiseEvent ShowVipForm("【活动】", "正在检测【活动内容】....", "", True)
        If ReDayString Is Nothing = True Then
            Call WeiXinTools.showMessage("查询【活动内容】出现问题。", 7, "【活动】", System.Drawing.ContentAlignment.MiddleCenter)
            XsUse.DisplayText = "查询【活动内容】出现问题。"
            vouchers_get = ""
            Exit Function
        End If

        ' Reply size decides the format: under 500 bytes is read as text and 500 or more as a
        ' zipped DataSet, so a text message from the service must stay under 500 bytes.
        If ReDayString.Length < 500 Then
            ReString = System.Text.Encoding.Default.GetString(ReDayString)
            ' Short replies without "OK:" are shown, but every short reply is returned,
            ' including a successful "OK:…".
            If Mid(ReString, 1, 3) <> "OK:" Then
                RaiseEvent ShowVipFormFix("【活动】", ReString, "SHOW", False)
            End If
            Return ReString
        Else
            ' If unzipping gives Nothing, loading is skipped and control still reaches the
            ' get_Return call below.
            ds = ZipDbClass.DSClass.UnZipDataSet(ReDayString)
            If Vou_Item Is Nothing Then Vou_Item = New VOU_Class(Me)
            If ds IsNot Nothing Then
                ' set_Vou_Data receives a copy, which lets the original DataSet be disposed
                ' right away. A non-"OK" result is shown and returned.
                ReString = Vou_Item.set_Vou_Data(ds.Copy)
                ds.Dispose()
                ds = Nothing
                If ReString <> "OK" Then
                    RaiseEvent ShowVipFormFix("【活动】", ReString, "SHOW", False)
                    Return ReString
                End If
            End If
            ReString = Vou_Item.get_Return()
            Return ReString
        End If
    End Function

    ''' <summary>
    ''' Groups sale lines that take part in a time-limited promotion and chooses which line
    ''' receives the offer.
    ''' </summary>
    Public Class cst_Time_Gm
        Public Property Items As New List(Of cst_Time_Xs_item)
        ''' <summary>
        ''' Picks one line from oList_Check: the lowest or highest retail price (lsj), or the
        ''' highest or lowest margin (lsj minus jhj), according to sMode.
        ''' </summary>
        Public Function get_Can_Cst(ByVal oList_Check As List(Of cst_Time_Xs_item), ByVal sMode As String) As cst_Time_Xs_item
            Dim oResult As cst_Time_Xs_item = Nothing
            Dim nIotem As Decimal = 0
            ' Starting values are 9999999 for the minimum modes and -9999999 for the maximum
            ' modes. Any other mode matches no branch, and so does an empty list; both return
            ' Nothing.
            If sMode = "最小零售价优惠" Or sMode = "当前最小毛利优惠" Then nIotem = 9999999
            If sMode = "最大零售价优惠" Or sMode = "当前最大毛利优惠" Then nIotem = -9999999
            For Each oo As cst_Time_Xs_item In oList_Check
                ' Uses <= and >=, so on a tie the later line wins. Example: retail prices 5,
                ' 3, 3 in 最小零售价优惠 mode select the third line.
                If sMode = "最小零售价优惠" And oo.xs_item.Xs.lsj.value <= nIotem Then
                    nIotem = oo.xs_item.Xs.lsj.value
                    oResult = oo
                End If
                If sMode = "最大零售价优惠" And oo.xs_item.Xs.lsj.value >= nIotem Then
                    nIotem = oo.xs_item.Xs.lsj.value
                    oResult = oo
                End If
                ' Margin example: a line with lsj 10 and jhj 6 gives 4, a line with lsj 8 and
                ' jhj 3 gives 5, so 当前最大毛利优惠 picks the second line.
                If sMode = "当前最大毛利优惠" And (oo.xs_item.Xs.lsj.value - oo.xs_item.Xs.jhj.value) >= nIotem Then
                    nIotem = oo.xs_item.Xs.lsj.value - oo.xs_item.Xs.jhj.value
                    oResult = oo
                End If
                If sMode = "当前最小毛利优惠" And (oo.xs_item.Xs.lsj.value - oo.xs_item.Xs.jhj.value) <= nIotem Then
                    nIotem = oo.xs_item.Xs.lsj.value - oo.xs_item.Xs.jhj.value
                    oResult = oo
                End If
            Next
            Return oResult
        End Function
        ''' <summary>
        ''' Counts the lines, not their quantities; Enough_Sl_Sum sums the quantities.
        ''' </summary>
        Public ReadOnly Property sl_sum As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>
        ''' Sums xssl when sXz is 够数 and xsje when it is 够金额; any other value gives 0. Example:
        ''' lines with quantities 2 and 3 total 5 under 够数.
        ''' </summary>
        Public ReadOnly Property Enough_Sl_Sum(ByVal sXz As String) As Decimal
            Get
                Dim rSum As Decimal = 0
                For Each oo As cst_Time_Xs_item In Items
                    If sXz = "够数" Then rSum = rSum + oo.xs_item.Xs.xssl.value
                    If sXz = "够金额" Then rSum = rSum + oo.xs_item.Xs.xsje.value
                Next
                Return rSum
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Pairs a sale line with the discount amount zkje assigned to it.
    ''' </summary>
    Public Class cst_Time_Xs_item
        Public Property xs_item As XsItemInfo = Nothing
        Public Property zkje As Decimal = 0
        ''' <summary>
        ''' Returns True only when sXz is 够数 or 够金额 and one of the line's states has one of the
        ''' four cstTime modes. The mode need not match sXz, so a 第N个 state qualifies under
        ''' either. UCase makes the CSTTIME tag case-insensitive.
        ''' </summary>
        Public Function Have_Cx(ByVal sXz As String) As Boolean
            If sXz = "够数" Or sXz = "够金额" Then
                For Each o_State As M_SaleStateItem In xs_item.State.M_State
                    If UCase(o_State.cstTime_Cx_Mode) = "{CSTTIME=}" Then Return True

                    If UCase(o_State.cstTime_Cx_Mode) = "{CSTTIME=够数}" Then Return True
                    If UCase(o_State.cstTime_Cx_Mode) = "{CSTTIME=够金额}" Then Return True
                    If UCase(o_State.cstTime_Cx_Mode) = "{CSTTIME=第N个}" Then Return True
                Next
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Result bundle: whether a promotion applied, the multiple used and an optional
    ''' display-only text.
    ''' </summary>
    Private Class AddCxStateReturn
        Public dOk As Boolean = False
        Public nUseBs As Integer = 0
        Public sJustShowText As String = ""
    End Class
    ''' <summary>
    ''' Spreads a used quantity over tier points in rotation, continuing from where an earlier
    ''' total left off.
    ''' </summary>
    Private Class XpointSlUseList
        ''' <summary>
        ''' 按X坐标的使用数量.
        ''' </summary>
        ''' <remarks></remarks>
        Public Items As New List(Of XpointSlUse)
        ''' <summary>
        ''' Example: points 1, 2 and 3 give nXmax 3. With nTotalSl 4 and nUsesl 3, counting
        ''' starts at 4 Mod 3 = 1 and then hits 2, 3 and, after wrapping, 1, so each point gets
        ''' one unit. XSL needs at least one point above 0, because Mod by a zero nXmax throws.
        ''' </summary>
        Public Sub CovertToMe(ByVal XSL As XpointSpnoList, ByVal nTotalSl As Decimal, ByVal nUsesl As Decimal)
            Items.Clear()
            Dim nXmax As Decimal = 0
            For Each oX As XpointItem In XSL.Items
                If oX.xPoint > nXmax Then nXmax = oX.xPoint
                Dim oo As New XpointSlUse
                oo.xPoint = oX.xPoint
                oo.nJg = oX.nJg
                oo.nUsesl = 0
                Items.Add(oo)
            Next
            Items.Sort(AddressOf CompareX)
            ' The Mod result gives the position already reached in the cycle, so the next unit
            ' lands on the following point.
            Dim nbs As Integer = nTotalSl Mod nXmax
            For i As Integer = 1 To nUsesl
                nbs = nbs + 1
                ' A count that matches no existing point is lost. For example, with points 1
                ' and 3, the unit at position 2 is never recorded.
                Call SetSl(nbs, 1)
                If nbs >= nXmax Then nbs = 0
            Next
            Dim nIndex As Integer = Items.Count - 1
            ' Walks backwards so that RemoveAt does not shift the indexes still to be visited.
            ' Only points that received units remain.
            For i As Integer = nIndex To 0 Step -1
                If Items(i).nUsesl = 0 Then Items.RemoveAt(i)
            Next
        End Sub
        ''' <summary>
        ''' Adds nSl to the first tier whose xPoint equals the given value exactly; otherwise it
        ''' does nothing.
        ''' </summary>
        Private Sub SetSl(ByVal xPoint As Decimal, ByVal nSl As Decimal)
            For Each oL As XpointSlUse In Items
                If oL.xPoint = xPoint Then
                    oL.nUsesl = oL.nUsesl + nSl
                    Exit For
                End If
            Next
        End Sub
        ''' <summary>
        ''' Orders tiers ascending by xPoint for Items.Sort.
        ''' </summary>
        Private Function CompareX(ByVal x As Object, ByVal y As Object) As Integer
            Dim oCx1 As XpointSlUse = CType(x, XpointSlUse)
            Dim oCx2 As XpointSlUse = CType(y, XpointSlUse)
            Return oCx1.xPoint - oCx2.xPoint
        End Function
    End Class

    ''' <summary>
    ''' One tier point together with its price nJg and the units counted on it.
    ''' </summary>
    Private Class XpointSlUse
        Public xPoint As Decimal = 0
        Public nUsesl As Decimal = 0
        Public nJg As Decimal = 0
    End Class

    ''' <summary>
    ''' A sale line with the quantity still available to a markdown and its tier quantity.
    ''' </summary>
    Private Class AllSaleDownCanUseItem
        Public oXs As XsItemInfo = Nothing
        Public nCanUseSl As Decimal = 0
        Public xPointSl As Decimal = 0
    End Class
    ''' <summary>
    ''' Links a sale line to a promotion: the quantity used, whether it applies, and whether
    ''' later promotions skip it.
    ''' </summary>
    Private Class CxXsPartner
        Public Usesl As Decimal = 0
        Public Xsitem As XsItemInfo = Nothing
        Public sGudi As String = ""
        Public dJustShow As Boolean = False
        Public sJustShowText As String = ""
        Public nValue As Decimal = 0
        ''' <summary>
        ''' x坐标.
        ''' </summary>
        ''' <remarks></remarks>
        Public nXpointSl As Decimal = 0
        ''' <summary>
        ''' 使用X坐标的表索引编号.
        ''' </summary>
        ''' <remarks></remarks>
        Public nXpointIndex As Decimal = 0
        ''' <summary>
        ''' 是否使用.
        ''' </summary>
        ''' <remarks></remarks>
        Public dUse As Boolean = True
        ''' <summary>
        ''' 是否让后面的促销跳过.
        ''' </summary>
        ''' <remarks></remarks>
        Public dJumpCx As Boolean = False
    End Class

    Partial Private Class XpointList
        Implements IDisposable
        ''' <summary>
        ''' Per-product lists (keyed by sSpno) of tier points. Each list is sorted ascending by
        ''' xPoint after loading, so its last item holds the largest point.
        ''' </summary>
        Public Items As New List(Of XpointSpnoList)
        Private disposedValue As Boolean = False ' 检测冗余的调用

        ''' <summary>
        ''' Adds every selected promotion row and then sorts each product's points; GetMaxSl
        ''' depends on that order.
        ''' </summary>
        Public Sub CovertToMe(ByVal oCx1SelectEd As List(Of seaPosTableInfo.Cx1Selected))
            Dim sXSpno As String = ""
            For Each oCx As seaPosTableInfo.Cx1Selected In oCx1SelectEd
                Call AddItems(oCx)
            Next
            For Each n As XpointSpnoList In Items
                n.Items.Sort(AddressOf Compare)
            Next
        End Sub
        ''' <summary>
        ''' Same as CovertToMe, but each row is stored through AddDownJeItems.
        ''' </summary>
        Public Sub CovertDownJeToMe(ByVal oCx1SelectEd As List(Of seaPosTableInfo.Cx1Selected))
            Dim sXSpno As String = ""
            For Each oCx As seaPosTableInfo.Cx1Selected In oCx1SelectEd
                Call AddDownJeItems(oCx)
            Next
            For Each n As XpointSpnoList In Items
                n.Items.Sort(AddressOf Compare)
            Next
        End Sub
        ''' <summary>
        ''' Appends to the list for a matching sSpno or starts a new one. nMoney is stored as
        ''' nJe and nOtherJe as nJg, and repeated points are kept, so lookups by point find only
        ''' the first one.
        ''' </summary>
        Private Sub AddDownJeItems(ByVal oCx As seaPosTableInfo.Cx1Selected)
            Dim oItem As XpointItem = Nothing
            For Each oL As XpointSpnoList In Items
                If oL.sSpno = oCx.sSpno Then
                    oItem = New XpointItem
                    oItem.nJe = oCx.nMoney
                    oItem.nJg = oCx.nOtherJe
                    oItem.xPoint = oCx.nXpoint
                    oL.Items.Add(oItem)
                    Exit Sub
                End If
            Next
            Dim oXL As XpointSpnoList = New XpointSpnoList
            oXL.sSpno = oCx.sSpno
            oItem = New XpointItem
            oItem.nJe = oCx.nMoney
            oItem.nJg = oCx.nOtherJe
            oItem.xPoint = oCx.nXpoint
            oXL.Items.Add(oItem)
            Items.Add(oXL)
        End Sub


        Private Function JsOtherJe() As Decimal

        End Function

        ''' <summary>
        ''' Returns the largest point, or 0 for an unknown product or an empty list.
        ''' </summary>
        Public Function GetMaxSl(ByVal sSpno As String) As Decimal
            For Each oL As XpointSpnoList In Items
                If oL.sSpno = sSpno Then
                    If oL.Items.Count <= 0 Then Return 0
                    Return oL.Items(oL.Items.Count - 1).xPoint
                End If
            Next
            Return 0
        End Function
        ''' <summary>
        ''' Returns the price at an exact point match, or -9999.99 when the product or point is
        ''' absent, so a missing tier is not mistaken for a price of 0.
        ''' </summary>
        Public Function GetJgBySpno(ByVal sSpno As String, ByVal nSl As Decimal) As Decimal
            For Each oL As XpointSpnoList In Items
                If oL.sSpno = sSpno Then
                    For Each oX As XpointItem In oL.Items
                        If oX.xPoint = nSl Then
                            Return oX.nJg
                        End If
                    Next
                End If
            Next
            Return -9999.99D
        End Function
        ''' <summary>
        ''' Walks the points in ascending order; each step takes nJe minus xPoint times nLsj
        ''' minus the previous step's value. Example: nLsj 10 with points (1, nJe 12) and (2,
        ''' nJe 25) gives 2, then 25 - 20 - 2 = 3, returned for nSl 2. Returns -1 when there is
        ''' no match.
        ''' </summary>
        Public Function GetOtherJeBySpno(ByVal sSpno As String, ByVal nSl As Decimal, ByVal nLsj As Decimal) As Decimal
            Dim nOtherAllJe As Decimal = 0
            For Each oL As XpointSpnoList In Items
                If oL.sSpno = sSpno Then
                    For Each oX As XpointItem In oL.Items
                        nOtherAllJe = oX.nJe - oX.xPoint * nLsj - nOtherAllJe
                        If oX.xPoint = nSl Then
                            Return nOtherAllJe
                        End If
                    Next
                End If
            Next
            Return -1
        End Function
        ''' <summary>
        ''' Sums nJe minus xPoint times nLsj over points strictly below nSl. Using the same
        ''' example, nSl 2 sums only point 1 and gives 2.
        ''' </summary>
        Private Function GetOtherAll(ByVal oL As XpointSpnoList, ByVal nSl As Decimal, ByVal nLsj As Decimal) As Decimal
            Dim nOtherAllJe As Decimal = 0
            For Each oX As XpointItem In oL.Items
                If oX.xPoint < nSl Then
                    nOtherAllJe = nOtherAllJe + oX.nJe - oX.xPoint * nLsj
                End If
            Next
            Return nOtherAllJe
        End Function

        ''' <summary>
        ''' Same lookup as GetJgBySpno, but returns 0 instead of -9999.99 when nothing matches.
        ''' </summary>
        Public Function GetJgByJe(ByVal sSpno As String, ByVal nSl As Decimal) As Decimal
            Dim nOhterJe As Decimal = 0
            For Each oL As XpointSpnoList In Items
                If oL.sSpno = sSpno Then
                    For Each oX As XpointItem In oL.Items
                        If oX.xPoint = nSl Then
                            Return oX.nJg
                        End If
                    Next
                End If
            Next
            Return nOhterJe
        End Function
        ''' <summary>
        ''' Orders tier items ascending by xPoint for the per-product sorts above.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer
            Dim oCx1 As XpointItem = CType(x, XpointItem)
            Dim oCx2 As XpointItem = CType(y, XpointItem)
            Return oCx1.xPoint - oCx2.xPoint
        End Function
    End Class


End Class
