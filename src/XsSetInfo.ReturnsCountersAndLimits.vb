Imports seaPosTableInfo
Imports smartOneLight.StringHelper
Imports WanJiKA_Class
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports MicrocodeShared

Partial Public Class XsSetInfo
    Implements IDisposable
#Region "-----退货处理操作"
    ''' <summary>
    ''' 退货处理
    ''' </summary>
    Public Sub SpTh()
        ' Each guard writes its reason to the display and leaves the current line untouched; the
        ' line is only changed once every check has passed, so no exit happens inside the
        ' Begin/End bracket further down.
        If Me.NoXs = True Then
            Me.XsUse.DisplayText = "退货操作错误!!无销售!!"
            Exit Sub
        End If
        If Me.NowXs Is Nothing Then
            Me.XsUse.DisplayText = "当前销售数据指针指向错误!!"
            Exit Sub
        End If
        ' A return negates the quantity, so a line already returned has a negative quantity and is
        ' refused here; it cannot be flipped back by a second return. A quantity of zero is
        ' refused as well.
        If Me.NowXs.Xs.xssl.value <= 0 Then
            Me.XsUse.DisplayText = "销售数量为负数或0,因此不能进行退货!"
            Exit Sub
        End If
        If Not Me.XsMode = 0 Then
            Me.XsUse.DisplayText = "结账模式不允许退货!"
            Exit Sub
        End If
        ' Val turns a non-numeric or empty dj3 into 0, so only a value that reads as exactly 1
        ' blocks the return.
        If Val(NowXs.Sc0.dj3.value) = 1 Then
            XsUse.DisplayText = "此商品被服务器设置为[不允许收款机退货]!!"
            RaiseEvent ShowVipFormFix("退货检测", "此商品被设置为[不允许收款机退货]", "", False)
            Exit Sub
        End If
        ' The password prompt comes after the cheaper checks, so the cashier is only asked for a
        ' line that could actually be returned. An empty Thpassword passes without any prompt.
        If Me.GetPasswordIfOk(Me.XsUse.Para.Thpassword.Value, "请输入退货密码") = False Then
            Me.XsUse.DisplayText = "密码输入错误!!"
            Exit Sub
        End If
        ' The member check only applies while VipMode is on; VipThCanUse then decides whether a
        ' return is allowed.
        If Me.XsUse.VipMode = True Then
            If Me.VipThCanUse = False Then
                Me.XsUse.DisplayText = "有会员业务不允许退货!!"
                RaiseEvent ShowVipFormFix("退货检测", "有会员业务不允许退货!!", "", False)
                Exit Sub
            End If
        End If
        ' Every Begin call here has a matching End call after the changes, and the End calls pass
        ' "CHANGE". All early exits happen before this point, so the bracket is always closed.
        Me.BeginChange("CHANGE")
        Me.AllStateBeginChange("NOCHANGE")
        Me.AllStateBeginDelete("NOCHANGE")
        ' Quantity, discount and sale amount are negated together so the line stays consistent;
        ' for example, a line with quantity 2, zkje 1 and xsje 19 becomes -2, -1 and -19, and bz
        ' is set to mark it.
        NowXs.Xs.xssl.value = 0 - NowXs.Xs.xssl.value
        NowXs.Xs.zkje.value = 0 - NowXs.Xs.zkje.value
        NowXs.Xs.xsje.value = 0 - NowXs.Xs.xsje.value
        NowXs.Xs.bz.value = "退货"
        Dim oStateitem As M_SaleStateItem
        ' Each promotion state's oldJe and Value are negated the same way. SetXsValue(NowXs) runs
        ' once for each state after it is flipped, so a line with no states never reaches it.
        For Each oStateitem In Me.NowXs.State.M_State
            oStateitem.oldJe = 0 - oStateitem.oldJe
            oStateitem.Value = 0 - oStateitem.Value
            Me.SetXsValue(Me.NowXs)
        Next
        ' StateChangedAll is only called when the line has at least one promotion state.
        If Me.NowXs.State.M_State.Count > 0 Then
            Me.NowXs.State.StateChangedAll("NOCHANGE")
        End If
        Me.AllStateEndChange("CHANGE")
        Me.AllStateEndDelete("CHANGE")
        Me.EndChange("CHANGE")

    End Sub

    ''' <summary>
    ''' 判断密码是否正确!
    ''' </summary>
    ''' <param name="sChePass">需要进行匹配的密码</param>
    ''' <param name="sTitle">进行密码输入时的提示标题</param>
    ''' <returns>是否密码正确的布尔返回值!同时如果存在事件委托则会根据委托事件返回密码!</returns>
    Private Function GetPasswordIfOk(ByVal sChePass As String, ByVal sTitle As String) As Boolean
        ' An empty expected password means no check, and the function returns True. With no
        ' GetPassword delegate the expected password is taken as the answer, so the check passes.
        ' A delegate answer of "NO_PASS" counts as a cancel, and any other mismatch counts as a
        ' wrong password; both return False with their own display message.
        Dim sReturnPassword As String = ""
        If sChePass <> "" Then
            If GetPassword Is Nothing Then
                sReturnPassword = sChePass
            Else
                sReturnPassword = GetPassword.Invoke(sTitle)
            End If
            If sReturnPassword = "NO_PASS" Then
                Me.XsUse.DisplayText = "取消输入密码!"
                Return False
            End If
            If sReturnPassword <> sChePass Then
                Me.XsUse.DisplayText = "输入的密码不正确"
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True (discount allowed) without contacting the server when the item is Nothing, when
    ''' control is not switched on, when the controlled-mode list is empty, when sZk_Mode is not in
    ''' that list, or when the current store is exempt. An empty basket returns False, and
    ''' everything else is decided by the server reply. Any exception shows the error and ends in
    ''' False.
    ''' </summary>
    Public Function check_Zk_Can_Use(sZk_Mode As String, sZk_data As String, sFh As String, oXs_Item As XsItemInfo) As Boolean
        If oXs_Item Is Nothing Then
            Return True
        End If

        Dim sIsUseZk As String = ""
        Dim sNoUseZkSc As String = ""
        Dim sUserZkModes As String = ""
        Dim bIsNoKZSc As Boolean = False

        ' Only the exact value "Y" turns control on; a missing key reads as "N".
        sIsUseZk = Me.RIni(Me.XsUse.Para.WcfParaSetupFile, "折扣控制", "是否启用折扣控制", "N")
        ''没有启用折扣控制
        If sIsUseZk <> "Y" Then
            Return True
        End If
        ''可用折扣方式为空! 
        sUserZkModes = Me.RIni(Me.XsUse.Para.WcfParaSetupFile, "折扣控制", "受控折扣方式", "")
        If sUserZkModes = "" Then
            Return True
        End If
        ''可用折扣为空或折扣方式不受控! 
        If InList(sUserZkModes, sZk_Mode, ",") = False Then
            Return True
        End If
        ''是否不受控的门店! 
        sNoUseZkSc = Me.RIni(Me.XsUse.Para.WcfParaSetupFile, "折扣控制", "不使用折扣控制的门店", "")

        Dim byT() As Byte
        Dim [oR] As smartOneLight.r_class

        ' UCase makes the comparison case-insensitive. An empty value or any of these phrases
        ' means every store is controlled, so the exemption lookup is skipped. Any other value is
        ' treated as a store list and checked against XsUse.Sc.
        Select Case UCase(sNoUseZkSc)
            Case "", "都使用", "都受控制", "全部都受控制", "全部都使用"
                bIsNoKZSc = False
                GoTo next1
            Case Else
        End Select
        bIsNoKZSc = True
next1:
        ''是否是不控制的门店! 
        If bIsNoKZSc = True Then
            If smartOneLight.Tools.CheckScInList(sNoUseZkSc, Me.XsUse.Sc) = True Then
                Return True
            End If
        End If

        ''清单中没有数据项,则不进行处理! 
        If Me.XsItems.Count <= 0 Then
            Return False
        End If
        Dim Wcf_Wan As GetWcfDataSet.AccWcfData = New GetWcfDataSet.AccWcfData(Me.XsUse.Para.WcfSetupFile)


        Dim Wcf_Cxtj As String = ""
        ' Only the single item passed in is described to the server. For example, spno 1001, xssl
        ' 2, xsdj 5, xsje 10 and zkje 1 fill the template as
        ' "spno=1001,xssl=2,xsdj=5,xsje=10,zkje=1".
        Dim Wcf_Cxtj_Model As String = "spno={spno},xssl={xssl},xsdj={xsdj},xsje={xsje},zkje={zkje}"
        Dim Wcf_Cxtj_Rep1 As String = ""

        Me.XsUse.DisplayText = "正在进行【折扣权限查询】..."
        Try

            Wcf_Cxtj_Rep1 = Wcf_Cxtj_Model


            Wcf_Cxtj_Rep1 = Replace(Wcf_Cxtj_Rep1, "{spno}", oXs_Item.Xs.spno.value.ToString)
            Wcf_Cxtj_Rep1 = Replace(Wcf_Cxtj_Rep1, "{xssl}", oXs_Item.Xs.xssl.value.ToString)
            Wcf_Cxtj_Rep1 = Replace(Wcf_Cxtj_Rep1, "{xsdj}", oXs_Item.Xs.xsdj.value.ToString)
            Wcf_Cxtj_Rep1 = Replace(Wcf_Cxtj_Rep1, "{xsje}", oXs_Item.Xs.xsje.value.ToString)
            Wcf_Cxtj_Rep1 = Replace(Wcf_Cxtj_Rep1, "{zkje}", oXs_Item.Xs.zkje.value.ToString)


            Wcf_Cxtj = Wcf_Cxtj_Rep1
            Wcf_Cxtj = Wcf_Cxtj.TrimEnd("|"c)

            ' sZk_Mode is passed ByVal, so rewriting it here does not affect the caller. From this
            ' point it holds the whole key=value request: the mode, period, sFh, discount data,
            ' store, till and cashier. The success message below therefore shows this full string.
            sZk_Mode = "zk_mode=" & sZk_Mode & ",ny=" & Me.XsUse.Ny & ",fh=" & sFh & ",zk_data=" & sZk_data
            sZk_Mode += ",sc=" & Me.XsUse.Sc & ",skj=" & Me.XsUse.Skj & ",sky=" & Me.XsUse.Sky

            Dim sErrInfo As String
            ' The same event is raised once before and once after the blocking server call; the
            ' two calls differ only in the last argument.
            RaiseEvent ShowVipForm("【折扣权限查询】", "正在请求[折扣权限]...", "", False)
            byT = Wcf_Wan.GetSeekZVip("折扣控制", "", "", "", sZk_Mode, Wcf_Cxtj)
            RaiseEvent ShowVipForm("【折扣权限查询", "正在请求[折扣权限]...", "", True)
            ' A Nothing reply is reported as a network problem and the discount is refused.
            If byT Is Nothing Then
                RaiseEvent ShowVipFormFix("折扣控制", "请求[折扣权限]出现网络问题,请稍后再试.", "", False)
                Return False
            End If
            sErrInfo = ""
            If byT.Length <= 20 Then
                sErrInfo = System.Text.Encoding.Default.GetString(byT)
            End If
            ' The reply bytes are turned into an r_class without decompression. Only an r_code of
            ' "OK" allows the discount; any other code shows r_msg both in the form and on the
            ' display.
            [oR] = CType(ZipDbClass.DSClass.BytesToObject_NoZip(byT), smartOneLight.r_class)
            If [oR] Is Nothing Then
                RaiseEvent ShowVipFormFix("[Nothing]", "服务器返回空白请求数据,禁止此优惠操作!", "", False)
                Return False
            End If

            If [oR].r_code <> "OK" Then
                RaiseEvent ShowVipFormFix("折扣控制", [oR].r_msg, "", False)
                XsUse.DisplayText = [oR].r_msg
                Return False
            End If
            Me.XsUse.DisplayText = "服务器允许优惠[" & sZk_Mode & "]"
            Return True
        Catch ex As Exception
            ' After the error is shown, Finally clears the locals and control falls through to
            ' Return False.
            smartOneLight.Tools.ShowErr(ex, "")
        Finally
            byT = Nothing
            [oR] = Nothing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The value is written through GetS.WIni to the given section and key.
    ''' </summary>
    Private Sub WIni(ByVal filename As String, ByVal Section As String, ByVal key As String, ByVal Value As String)
        MicrocodeStrIoClass.GetS.WIni(filename, Section, key, Value)
    End Sub

    ''' <summary>
    ''' GetS.RIni gives the trimmed value, or idefault when the key is missing.
    ''' </summary>
    Private Function RIni(ByVal filename As String, ByVal Section As String, ByVal key As String, ByVal idefault As String) As String
        Return MicrocodeStrIoClass.GetS.RIni(filename, Section, key, idefault)
    End Function

    ''' <summary>
    ''' Reads Count/Xs from DataChanged.Ini and adds nShowCount to it. The file is only written when
    ''' nShowCount is non-zero: for example, a stored 5 plus 2 writes 7 and sets Send/canSend to
    ''' True, while a call with 0 writes nothing.
    ''' </summary>
    Public Sub WriteCount(ByVal nShowCount As Integer)
        Dim nCount As Integer = 0
        nCount = CInt(RIni(XsUse.Para.WcfSetupPath & "\DataChanged.Ini", "Count", "Xs", "0"))
        nCount = nCount + nShowCount
        If nShowCount <> 0 Then
            WIni(XsUse.Para.WcfSetupPath & "\DataChanged.Ini", "Count", "Xs", nCount.ToString)
            WIni(XsUse.Para.WcfSetupPath & "\DataChanged.Ini", "Send", "canSend", "True")
        End If
    End Sub

    ''' <summary>
    ''' Sets the same canSend flag as WriteCount without touching the counter.
    ''' </summary>
    Public Sub setCanSend()
        WIni(XsUse.Para.WcfSetupPath & "\DataChanged.Ini", "Send", "canSend", "True")
    End Sub

    ''' <summary>
    ''' 读取参数文件[xsgz]中的count值,小于等于0时返回1
    ''' </summary>
    Public Function getGzCount() As Integer
        Dim t As Integer

        t = 3


        ' Reads xsgz/count from parasetup.Ini, with 3 as the default when the key is missing. Any
        ' value of 0 or below is raised to 1, so 0 and -2 both give 1.
        t = CInt(MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfSetupPath + "\parasetup.Ini", "xsgz", "count", CType(3, String)))

        If t <= 0 Then
            t = 1
        End If


        Return t
    End Function

    ''' <summary>
    ''' Uses reflection on the runtime type of oState. Every public property is copied into o under
    ''' the same name as its string form through IxdeTroTools.SetItemValue.
    ''' </summary>
    Private Sub ConvertState(ByVal oState As Object, ByRef o As Object)

        Dim aP As System.Reflection.PropertyInfo()
        aP = oState.GetType.GetProperties()

        Dim s As Object

        For Each p As System.Reflection.PropertyInfo In aP
            s = p.GetValue(oState, Nothing)
            IxdeTroTools.SetItemValue(o, p.Name, Convert.ToString(s))
        Next
    End Sub
#End Region

    ''' <summary>
    ''' When XlMode is non-zero the function returns True at once and nothing is stamped or written.
    ''' Otherwise it stamps every row, collects all SQL into one table, and runs that same table
    ''' against XsNy and then XsShared.
    ''' </summary>
    Public Function WriteXs() As Boolean
        Me._JzError = ""
        If Val(Me.XsUse.Para.XlMode.Value) <> 0 Then
            Return True
        End If
        Dim bReturn As Boolean = False

        Dim xsItem As XsItemInfo
        Dim xsFkItem As XsfkItemInfo
        For Each xsItem In Me.XsItems
            xsItem.Xs.chgdate.value = Format(Date.Now, "yyyy-MM-dd")
            xsItem.Xs.chgtime.value = Format(Date.Now, "HH:mm:ss")
            ' Dashes are removed from Ny; the first six characters become ym and the first four
            ' become yy.
            xsItem.Xs.ym.value = Mid(Replace(Me.XsUse.Ny, "-", ""), 1, 6)
            xsItem.Xs.yy.value = Mid(Replace(Me.XsUse.Ny, "-", ""), 1, 4)
            xsItem.Xs.saleid.value = Me.XsUse.Guidstring
            ' The member id comes from the first sale card. An IC card, when present, overrides it
            ' and sets vipsx to "I". This stamp happens before SaveXsStateToMdb, which copies vip
            ' into each state's other2.
            If Me._SaleCardItems.Count > 0 Then
                xsItem.Xs.vip.value = Me._SaleCardItems(0).Card.id.value
            Else
                xsItem.Xs.vip.value = ""
            End If
            If Me.Xs_IC_Card IsNot Nothing Then
                xsItem.Xs.vip.value = Me.Xs_IC_Card.vipInfo.vipId
                xsItem.Xs.vipsx.value = "I"
            End If
        Next
        For Each xsFkItem In Me.XsFkItems
            xsFkItem.Xsfk.chgdate.value = Format(Date.Now, "yyyy-MM-dd")
            xsFkItem.Xsfk.chgtime.value = Format(Date.Now, "HH:mm:ss")
            xsFkItem.Xsfk.ym.value = Mid(Replace(Me.XsUse.Ny, "-", ""), 1, 6)
            xsFkItem.Xsfk.yy.value = Mid(Replace(Me.XsUse.Ny, "-", ""), 1, 4)
            ' Payment rows get the receipt number Lsh and the same saleid as the item rows, which
            ' ties them to the sale.
            xsFkItem.Xsfk.lsh.value = Me.XsUse.Lsh
            xsFkItem.Xsfk.saleid.value = Me.XsUse.Guidstring
        Next
        Dim dTableRun As DataTable
        Dim bOk As Boolean

        ' SaveToMdb, SaveXsStateToMdb and saveICDataToMdb all append to this one table. An
        ' exception in any of them returns False before any store is written.
        dTableRun = Me.Acc.CreateRunSqlTable
        Try
            ''写入数据! 
            SaveToMdb(dTableRun)
            SaveXsStateToMdb(dTableRun)
            saveICDataToMdb(dTableRun)
        Catch ex As Exception
            Me.WriteError(ex, "")
            smartOneLight.Tools.ShowErr(ex, "")
            Return False
        End Try
        ' A table with no statements counts as a failed write.
        If dTableRun.Rows.Count <= 0 Then
            Return False
        End If
        bOk = True
        Try
            ' SetMode chooses the target store before RunSqlMore. If XsNy returns False, bOk
            ' becomes False but XsShared is still written. If XsNy throws, the function returns at
            ' once and XsShared is skipped.
            Me.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
            bReturn = Me.AccXs.RunSqlMore(dTableRun)
            If bReturn = False Then
                bOk = False
            End If
        Catch ex As Exception
            Me.WriteError(ex, "写XsNY出现问题")
            MsgBox(ex.Message)
            bOk = False
            ShowFormFix("XsNy Error:", "写入本地缓存【XsNy】出现问题,终止结账!!", "", False)
            Return bOk
        End Try


        Try
            bReturn = True
            ' For an Ini-type store the XsShared pass is skipped and bReturn stays True, so the
            ' result depends only on XsNy.
            If Me.AccXs.meType <> DbFactory.DbFactory.DbType.Ini Then
                Me.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsShared)
                bReturn = Me.AccXs.RunSqlMore(dTableRun)
            End If

            If bReturn = False Then
                bOk = False
            End If
        Catch ex As Exception
            Me.WriteError(ex, "")
            MsgBox(ex.Message)
            bOk = False
            ShowFormFix("XsShared Error:", "写入本地同步引擎【XsShared】出现问题,终止结账!!", "", False)
            Return bOk
        End Try
        Return bOk

    End Function

#Region "-----保存整个状态数据!-----"
    ''' <summary>
    ''' Copies the parent line's keys onto each of its promotion states and saves them to the file.
    ''' Indexid restarts at 0 for each line and is zero-padded to four digits (0000, 0001, …), while
    ''' nIndexId keeps counting across all lines. Each save gives every state a new Guid.
    ''' </summary>
    Private Sub SaveXsStateToFile(ByVal sFile As String)
        Dim nIndexId As Integer = 0
        Dim oXsItem As XsItemInfo
        Dim oStateitem As M_SaleStateItem

        Dim nIndex As Integer = 0
        For Each oXsItem In Me.XsItems
            nIndex = 0
            For Each oStateitem In oXsItem.State.M_State
                oStateitem.ParentOnlyid = oXsItem.Xs.onlyid.value
                oStateitem.Ny = oXsItem.Xs.ny.value
                oStateitem.Skj = oXsItem.Xs.jqh.value
                oStateitem.Sc = oXsItem.Xs.sc.value
                oStateitem.Sky = oXsItem.Xs.sky.value
                oStateitem.Indexid = Microsoft.VisualBasic.Right("0000" & nIndex.ToString, 4)
                oStateitem.OnlyId = Guid.NewGuid.ToString
                oStateitem.ChgDate = oXsItem.Xs.chgdate.value
                oStateitem.ChgTime = oXsItem.Xs.chgtime.value
                oStateitem.ChgMode = "N"
                oStateitem.SaveToFileAll(sFile, nIndexId)
                nIndexId += 1
                nIndex += 1
            Next
        Next
    End Sub
#End Region

#Region "-----保存整个状态到MDB"
    ''' <summary>
    ''' Works like SaveXsStateToFile, but also stamps other2 with the line's vip and lsh with the
    ''' receipt number. It then appends the state's SQL to dTableRun instead of writing a file.
    ''' </summary>
    Private Sub SaveXsStateToMdb(ByVal dTableRun As DataTable)
        Dim nIndexId As Integer = 0
        Dim oXsItem As XsItemInfo
        Dim oStateitem As M_SaleStateItem
        Dim nIndex As Integer = 0
        For Each oXsItem In Me.XsItems
            nIndex = 0
            For Each oStateitem In oXsItem.State.M_State
                oStateitem.ParentOnlyid = oXsItem.Xs.onlyid.value
                oStateitem.other2 = oXsItem.Xs.vip.value
                oStateitem.Ny = oXsItem.Xs.ny.value
                oStateitem.Skj = oXsItem.Xs.jqh.value
                oStateitem.Sc = oXsItem.Xs.sc.value
                oStateitem.Sky = oXsItem.Xs.sky.value
                oStateitem.lsh = Me.XsUse.Lsh
                oStateitem.Indexid = Microsoft.VisualBasic.Right("0000" & nIndex.ToString, 4)
                oStateitem.OnlyId = Guid.NewGuid.ToString
                oStateitem.ChgDate = oXsItem.Xs.chgdate.value
                oStateitem.ChgTime = oXsItem.Xs.chgtime.value
                oStateitem.ChgMode = "N"
                oStateitem.SaveToMdbAll(dTableRun)
                nIndexId += 1
                nIndex += 1
            Next
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Writes one INI entry per promotion state under section "M_State", with keys formed as
    ''' sXsId_M_State1, sXsId_M_State2 and so on. A line with no states writes nothing.
    ''' </summary>
    Private Sub WriteXsState(ByVal sFile As String, ByVal sXsId As String, ByVal oXsItemInfo As XsItemInfo, ByVal sDate As String, ByVal sTime As String, ByVal sParentOnlyid As String)
        If oXsItemInfo.State.M_State.Count <= 0 Then
            Return
        End If
        Dim oxsstateInfo As New seaPosTableInfo.xsstateInfo
        Dim oStateItem As M_SaleStateItem
        Dim IndexId As Integer = 1
        Dim sValue As String = ""
        Dim sMode As String = "M"
        For Each oStateItem In oXsItemInfo.State.M_State
            ' XsUse is copied after the state item, so any property name both objects share ends
            ' up with the XsUse value. The explicit fields below then override both. The same
            ' xsstateInfo is reused across states, so fields that are not overwritten keep the
            ' previous state's values.
            ConvertState(oStateItem, oxsstateInfo)
            ConvertState(Me.XsUse, oxsstateInfo)
            oxsstateInfo.indexid.value = IndexId
            oxsstateInfo.cxmode.value = oStateItem.CxMode
            oxsstateInfo.cxlx.value = oStateItem.CxLx
            oxsstateInfo.chgdate.value = sDate
            oxsstateInfo.chgtime.value = sTime
            oxsstateInfo.onlyid.value = MicrocodeStrIoClass.GetS.GetUniqueId
            oxsstateInfo.parentonlyid.value = sParentOnlyid
            sValue = IxdeTroTools.GetSaveString(oxsstateInfo, XsUse.Para.XsStateMFiledList.Value)
            MicrocodeStrIoClass.GetS.WIni(sFile, sMode & "_State", sXsId & "_" & sMode & "_State" & IndexId.ToString, sValue)
            IndexId += 1
        Next
    End Sub

    ''' <summary>
    ''' JsXsHj runs first so the Hjje totals written here match the current lines. Each total, count
    ''' and timestamp is written under sScetion.
    ''' </summary>
    Private Sub SaveToFile(ByVal sFile As String, ByVal sScetion As String)
        Dim sDate As String
        Dim sTime As String
        sDate = Format(Date.Now, "yyyy-MM-dd")
        sTime = Format(Date.Now, "HH:mm:ss")
        Me.JsXsHj()
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "XsJe", Me.Hjje(XsSetInfo.HjMode.XS).ToString)
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "ZkJe", Me.Hjje(XsSetInfo.HjMode.ZK).ToString)
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "SkJe", Me.Hjje(XsSetInfo.HjMode.SK).ToString)
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "XsCount", Me._XsItems.Count.ToString)
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "XsFkCount", Me._XsFkItems.Count.ToString)
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "XsCardCount", Me._XsCardItems.Count.ToString)
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "ChgDate", sDate)
        MicrocodeStrIoClass.GetS.WIni(sFile, sScetion, "ChgTime", sTime)
    End Sub

#Region "-----检查商品商品数量是否已经超过"

    ''' <summary>
    ''' Returns the line quantity minus the UseSl of every promotion on it. For example, a quantity
    ''' of 5 with promotions using 2 and 1 gives 2.
    ''' </summary>
    Public Function GetSpCanuseSl(ByVal oXsitem As XsItemInfo) As Decimal
        Dim nSl As Decimal
        nSl = oXsitem.Xs.xssl.value
        Dim oXsCxState As XsCxState
        For Each oXsCxState In oXsitem.CxList
            nSl -= oXsCxState.UseSl
        Next
        Return nSl
    End Function


    ''' <summary>
    ''' Adds up GetSpCanuseRepeatSl over every line whose spno matches sSpno, ignoring case.
    ''' </summary>
    Private Function GetSpAllRepeatSl(ByVal sId As String, ByVal sSpno As String) As Decimal
        '商品销售数量!
        Dim nSpSl As Decimal
        nSpSl = 0
        Dim oXsItem As XsItemInfo
        For Each oXsItem In Me.XsItems
            If UCase(oXsItem.Xs.spno.value) = UCase(sSpno) Then
                nSpSl += Me.GetSpCanuseRepeatSl(sId, oXsItem)
            End If
        Next
        Return nSpSl
    End Function

    '限购不应该加上不降价的商品数量!
    Private Function GetSpCanuseRepeatSl_N_DownPrice(ByVal sId As String, ByVal sSpno As String) As Decimal
        '商品销售数量!
        Dim nSpSl As Decimal
        nSpSl = 0
        Dim oXsItem As XsItemInfo
        Dim oXsCxState As XsCxState
        For Each oXsItem In Me.XsItems
            If oXsItem.Xs.spno.value = sSpno Then ''不降价的总数
                nSpSl += oXsItem.Xs.xssl.value
                ''需要扣除限购数量
                For Each oXsCxState In oXsItem.CxList
                    nSpSl -= oXsCxState.UseSl
                    If oXsCxState.RepeatSl <> 0 Then
                        If UCase(oXsCxState.Critical.GetCxMode("MODE")) = UCase(sId) Then
                            nSpSl += oXsCxState.UseSl
                        End If
                    End If
                Next
            End If

        Next
        Return nSpSl
    End Function

    ''' <summary>
    ''' Each promotion's UseSl is subtracted, but it is added back when the state repeats (non-zero
    ''' RepeatSl) and its MODE matches sId. For example, a quantity of 5 with a matching repeating
    ''' state using 2 and another promotion using 1 gives 5-2+2-1 = 4.
    ''' </summary>
    Private Function GetSpCanuseRepeatSl(ByVal sId As String, ByVal oXsitem As XsItemInfo) As Decimal
        Dim nSl As Decimal
        nSl = oXsitem.Xs.xssl.value
        Dim oXsCxState As XsCxState
        For Each oXsCxState In oXsitem.CxList
            nSl -= oXsCxState.UseSl
            If oXsCxState.RepeatSl <> 0 Then
                If UCase(oXsCxState.Critical.GetCxMode("MODE")) = UCase(sId) Then
                    nSl += oXsCxState.UseSl
                End If
            End If
        Next
        Return nSl

    End Function
    '1)某活动限购数量为1。
    '首次销售购物篮中该活动的商品数量(商品A)为3，实际参加活动的商品数量为1，不可用限购商品数量为2；
    '2)第二次销售限购时，又加入1个商品A到购物篮且实际参加活动，此时购物篮该活动商品数量为2，其中一个为实际参加活动的，另一个为不可用限购商品。
    Private Function GetSpNoMaxSl(ByVal sId As String, ByVal oXsitem As XsItemInfo, ByVal nMaxSl As Decimal, ByRef nRXpointSl As Decimal) As Decimal
        Dim nSl As Decimal
        nSl = oXsitem.Xs.xssl.value
        Dim nXpointSl As Decimal
        nXpointSl = 0
        Dim oXsCxState As XsCxState
        For Each oXsCxState In oXsitem.CxList
            nSl -= oXsCxState.UseSl
            If UCase(oXsCxState.Critical.GetCxMode("MODE")) = UCase(sId) Then
                If oXsCxState.XpointSl <> nMaxSl Then
                    nSl += oXsCxState.UseSl
                    nXpointSl += oXsCxState.XpointSl
                End If
            End If
        Next
        nRXpointSl = nXpointSl
        Return nSl
    End Function

    ''' <summary>
    ''' Like GetSpCanuseRepeatSl but without the RepeatSl condition: every state whose MODE matches
    ''' sId is added back. The result is the quantity minus what other promotions use.
    ''' </summary>
    Private Function GetSlDownJe(ByVal sId As String, ByVal oXsitem As XsItemInfo) As Decimal
        Dim nSl As Decimal
        nSl = oXsitem.Xs.xssl.value
        Dim nXpointSl As Decimal
        nXpointSl = 0
        Dim oXsCxState As XsCxState
        For Each oXsCxState In oXsitem.CxList
            nSl -= oXsCxState.UseSl
            If UCase(oXsCxState.Critical.GetCxMode("MODE")) = UCase(sId) Then
                nSl += oXsCxState.UseSl
            End If
        Next
        Return nSl
    End Function
#End Region

End Class
