Imports System.Xml.XPath
Imports System.Xml
Imports DbFactory
Imports seaPosTableInfo
Imports MicrocodeShared
Imports MicrocodeShared.MicrocodeStrIoClass
Imports CxCritical

Partial Public Class XsSetInfo
    Implements IDisposable


    ''' <summary>
    ''' 将所指定的金额将价格覆盖
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DpZdJe()
        ' Guards run in a fixed order. First there must be a sale, then the item's ifzdje flag
        ' must allow it, and only after that is the typed text looked at. Empty text prompts the
        ' operator and calls InitRow.
        If NoXs() Then Exit Sub

        If Not checkCanZdJe() Then Exit Sub

        Dim oValue As String
        If XsUse.Text.Trim = "" Then
            XsUse.DisplayText = "请输入需要指定的金额!"
            XsUse.InitRow()
            Exit Sub
        End If


        ' This runs before the numeric test. Val reads only the leading number, so Val("12abc") is
        ' 12 and Val("abc") is 0. Text that is not a number therefore passes this limit and is
        ' rejected by IsNumeric below.
        If Val(XsUse.Text.Trim) > Val(XsUse.Para.maxNumeric.Value) Then
            XsUse.Text = ""
            XsUse.DisplayText = "收款数据大于[" & XsUse.Para.maxNumeric.Value & "]"
            Exit Sub
        End If

        ' The input is copied and cleared before it is validated, so every later rejection makes
        ' the operator type the amount again.
        Dim sBak As String = ""
        sBak = XsUse.Text
        XsUse.Text = ""

        oValue = sBak
        If Not IsNumeric(oValue) Then
            XsUse.DisplayText = "您输入的信息不是有效的数字->" & oValue
            Exit Sub
        End If

        If Val(oValue) <= 0 Then
            XsUse.DisplayText = "所指定的价格不能是【0】或负数!"
            Exit Sub
        End If
        ' The margin check runs only on non-lite tills for items whose ifjczk is "Y". Because the
        ' value is a whole line amount, cost is jhj times xssl. For example, amount 30, jhj 8 and
        ' xssl 3 give 30 - 24 = 6, which is blocked when mlldq is 10.
        If Not XsUse.Para.isLite Then
            If NowXs.Sc0.ifjczk.value = "Y" Then '［检查商品折扣］那么在此部分检查毛利的限制
                If Val(oValue) - (NowXs.Sc0.jhj.value * NowXs.Xs.xssl.value) < NowXs.Sc0.mlldq.value Then
                    RaiseEvent ShowVipFormFix("毛利检测", "指定的金额造成毛利小于系统中指定的数值!!(" & NowXs.Sc0.spno.value & " " & NowXs.Sc0.longmc.value & ")", "", False)
                    Exit Sub
                End If
            End If
        End If



        ' The line amount is applied by JsDp under state DPZDJE, using the same "CHANGE" mode as
        ' the price override and the flash buy.
        JsDp(XsItemState.DPZDJE, "", Val(oValue), NowXs, Nothing, True, Nothing, "CHANGE", False)
    End Sub

    ''' <summary>
    ''' Returns True when the item's ifzdjg is Nothing, so an item without the flag may have its
    ''' price overridden. Any value other than "Y" is refused with a notice.
    ''' </summary>
    Private Function checkCanZdjg() As Boolean
        If NoXs() Then Return False
        If NowXs Is Nothing Then Return False
        If NowXs.Sc0.ifzdjg.value Is Nothing Then Return True
        If NowXs.Sc0.ifzdjg.value <> "Y" Then
            RaiseEvent ShowVipFormFix("指定价格限制", "此商品不允许指定价格", "", False)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same rule as checkCanZdjg, applied to the line-amount flag ifzdje.
    ''' </summary>
    Private Function checkCanZdJe() As Boolean
        If NoXs() Then Return False
        If NowXs Is Nothing Then Return False
        If NowXs.Sc0.ifzdje.value Is Nothing Then Return True
        If NowXs.Sc0.ifzdje.value <> "Y" Then
            RaiseEvent ShowVipFormFix("指定金额", "系统中不允许此商品指定金额!!", "", False)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The typed text goes through Val with no further checks, so empty text yields 0. The state
    ''' detail joins the two ids with a colon: sP_id "12" and sVou_id "7" give "12:7".
    ''' </summary>
    Public Sub Flash_buy(ByVal sP_id As String, ByVal sVou_id As String)
        If NoXs() Then Exit Sub


        Dim oValue As String = ""
        Dim sBak As String = Me.XsUse.Text
        XsUse.Text = ""


        JsDp(XsItemState.flash_Vou, sP_id & ":" & sVou_id, Val(sBak), Me.NowXs, Nothing, True, Nothing, "CHANGE", False)
    End Sub

    ''' <summary>
    ''' When dPjpc is True, the new price is the item's own cost Xs.jhj. That path skips the
    ''' permission check, the empty-text prompt and the margin check, though the typed text is still
    ''' cleared.
    ''' </summary>
    Public Sub ZdJg(Optional ByVal dPjpc As Boolean = False)

        If NoXs() Then Exit Sub
        Dim oValue As String = ""
        If dPjpc Then
            oValue = NowXs.Xs.jhj.value
        Else
            If Not checkCanZdjg() Then Exit Sub
            If XsUse.Text.Trim = "" Then
                XsUse.DisplayText = "请输入需要指定的价格!"
                XsUse.InitRow()
                Exit Sub
            End If
            oValue = XsUse.Text
        End If
        XsUse.Text = ""

        If Not IsNumeric(oValue) Then
            XsUse.DisplayText = "您输入的信息不是有效的数字->" & oValue
            Exit Sub
        End If

        If Val(oValue) <= 0 Then
            XsUse.DisplayText = "所指定的价格不能是【0】或负数!"

            Exit Sub
        End If

        ' A price equal to the current unit price xsdj is rejected, so an override that changes
        ' nothing is never recorded as a state.
        If Val(oValue) = NowXs.Xs.xsdj.value Then
            XsUse.DisplayText = "所指定的价格和原价格一样!"
            Exit Sub
        End If
        ' Here the margin is per unit: price minus Sc0.jhj, compared with mlldq. For example,
        ' price 12 and jhj 10 leave 2, which is blocked when mlldq is 3.
        If Not XsUse.Para.isLite And Not dPjpc Then
            If NowXs.Sc0.ifjczk.value = "Y" Then '［检查商品折扣］那么在此部分检查毛利的限制
                If Val(oValue) - NowXs.Sc0.jhj.value < NowXs.Sc0.mlldq.value Then
                    RaiseEvent ShowVipFormFix("毛利检测", "指定价格的毛利小于系统中指定的数值!!(" & NowXs.Sc0.spno.value & " " & NowXs.Sc0.longmc.value & ")", "", False)
                    Exit Sub
                End If
            End If
        End If
        JsDp(XsItemState.DPZDJG, "", Val(oValue), Me.NowXs, Nothing, True, Nothing, "CHANGE", False)
    End Sub


    ''' <summary>
    ''' Recomputes the item's discount total zkje as the sum of every state value on it, formatted
    ''' to two decimals. Values 1.5 and 0.25 give "1.75".
    ''' </summary>
    Private Sub SetXsValue(ByVal oXsItem As XsItemInfo)
        Dim oXs As xsInfo = oXsItem.Xs
        Dim sTotal As Decimal = 0
        For Each oV As M_SaleStateItem In oXsItem.State.M_State
            sTotal = sTotal + oV.Value
        Next
        oXs.zkje.value = Format(sTotal, "######0.00")
    End Sub

    ''' <summary>
    ''' Sums the values of only those states whose Id matches. When ifOnly is False it returns 0
    ''' without looking at the states.
    ''' </summary>
    Private Function GetStateValue(ByVal sId As XsItemState, ByVal oXsItem As XsItemInfo, Optional ByVal ifOnly As Boolean = True) As Decimal
        If Not ifOnly Then Return 0
        Dim sTotal As Decimal = 0
        For Each oV As M_SaleStateItem In oXsItem.State.M_State
            If oV.Id = sId Then
                sTotal = sTotal + oV.Value
            End If
        Next
        Return sTotal
    End Function

    ''' <summary>
    ''' iBfb keeps the first index of a percentage discount, while iZdJg keeps the last index of a
    ''' price override because it is overwritten on each match. Copies of the percentage states are
    ''' collected so they can be applied again.
    ''' </summary>
    Private Sub MoveBfb(ByVal oXsItem As XsItemInfo)
        Dim iBfb As Integer = 999
        Dim iZdJg As Integer = 999
        Dim oState As IList(Of M_SaleStateItem) = New List(Of M_SaleStateItem)
        Dim i As Integer
        For i = 0 To oXsItem.State.M_State.Count - 1
            If oXsItem.State.M_State(i).Id = XsItemState.DPBFBZK Then
                If i < iBfb Then iBfb = i
                Dim iTmp As New M_SaleStateItem(XsItemState.DPBFBZK)
                iTmp.CopyToMe(oXsItem.State.M_State(i))
                oState.Add(iTmp)
            End If
            If oXsItem.State.M_State(i).Id = XsItemState.DPZDJG Then
                iZdJg = i
            End If
        Next

        '将所有的百分比折扣的位置找到，并且将百分比折扣，挪到指定价格的后面
        If iBfb >= iZdJg Then
            oState.Clear()
            oState = Nothing
            Exit Sub
        End If

        '删除所有指定的状态
        Dim oV As M_SaleStateItem
        ' zkje is recomputed after each deletion so the total matches the states that remain
        ' before DpBfbZk re-applies the saved rates ZKL.
        For Each oV In oState
            oXsItem.State.DeleteMState(oV.Id, "CHANGE")
            SetXsValue(oXsItem)
        Next

        For Each oV In oState


            DpBfbZk(oV.ZKL, "")
        Next

    End Sub


    ''' <summary>
    ''' 发现无销售
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NoXs() As Boolean
        ' Clearing the typed text here means every caller that exits on an empty sale also
        ' discards the operator's input.
        If XsItems.Count <= 0 Then
            XsUse.Text = ""

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Empty text does nothing. Otherwise the text is copied and cleared before the event is
    ''' raised, so the handler receives the value and the input line is already empty.
    ''' </summary>
    Public Sub DoReports()
        If XsUse.Text = "" Then Exit Sub
        Dim sTmp As String = XsUse.Text
        XsUse.Text = ""
        RaiseEvent E_DoReports(sTmp)

    End Sub

    ''' <summary>
    ''' 将当前的XSSET信息写入文件
    ''' 如果文件存在，那么先删除文件
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveToFile(ByVal sFile As String) As Boolean
        ' The directory is created and any old file deleted first, so INI sections from an earlier
        ' sale cannot mix into this one. If any step throws, the error is logged and shown and the
        ' method returns False, and the file may be left only partly written.
        Dim mFileInfo As New IO.FileInfo(sFile)
        Try
            If Not IO.Directory.Exists(mFileInfo.DirectoryName) Then
                IO.Directory.CreateDirectory(mFileInfo.DirectoryName)
            End If
            If IO.File.Exists(sFile) Then Kill(sFile)

            ' This two-argument call is a different overload, not recursion. It writes this
            ' object's parameters under "PARA", and XsUse then writes its own parameters to the
            ' same file.
            SaveToFile(sFile, "PARA") '保存参数
            XsUse.SaveToFile(sFile, "PARA")

            Critical.SaveToFile(sFile) '保存关键字

            SaveXsItemsToFile(sFile) '保存所有的销售
            '保存全单折扣
            GlobalSaleToFile(sFile, "ALL")
            '保存全部的支付的方式
            SaveXjzkToFile(sFile)
            SaveXsfkToFile(sFile)

            '保存表单
            SaveUseTableToFile(sFile)
            SaveSaleCardToFile(sFile)
            Return True
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
            Return False
        Finally
            mFileInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' 针对Lite 卖场
    ''' </summary>
    ''' <param name="dTableRun"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveToMdb(ByVal dTableRun As DataTable) As Boolean
        ' Only items, payments and cash discounts go to the table. The whole-sale discount, cards
        ' and the use table are not written here.
        SaveXsItemsToMdb(dTableRun) '保存所有的销售
        SaveXsfkToMdb(dTableRun)
        SaveXjzkToMdb(dTableRun)
        Return True
    End Function
    Private Sub GlobalSaleToFile(ByVal sFile As String, ByVal sMode As String)
        _GlobalSale.SaveToFile(sFile, sMode)
    End Sub

    ''' <summary>
    ''' Items are renumbered in xh as four-digit, 1-based, zero-padded strings. Row 7 gives "0007",
    ''' and Right keeps only the last four digits, so row 12345 gives "2345". Each item's Index (its
    ''' key, and its number in partner links) is first set to its place in XsItems, as on loading.
    ''' </summary>
    Private Sub SaveXsItemsToFile(ByVal sFile As String)
        For Each oItem As XsItemInfo In XsItems : oItem.Index = XsItems.IndexOf(oItem) : Next
        Dim Row As Integer = 1
        For Each oXsItem As XsItemInfo In XsItems
            oXsItem.Xs.xh.value = Microsoft.VisualBasic.Right("0000" & Row.ToString, 4)
            oXsItem.SaveToFile(sFile)
            Row = Row + 1
        Next
    End Sub
    Private Sub SaveXsItemsToMdb(ByVal dRuntable As DataTable)
        Dim Row As Integer = 1
        For Each oXsItem As XsItemInfo In XsItems
            oXsItem.Xs.xh.value = Microsoft.VisualBasic.Right("0000" & Row.ToString, 4)
            oXsItem.SaveToMdb(dRuntable)
            Row = Row + 1
        Next
    End Sub

    ''' <summary>
    ''' Single quotes are doubled so a code like O'K stays inside the SQL literal as O''K. Table
    ''' zsp0 is used when Scno is "ALL_" in any case, otherwise sc0. SQLite uses "limit 0,1" and
    ''' other databases use "top 1". When nothing is found, the method returns a message instead of
    ''' the record string, and that message is what gets saved.
    ''' </summary>
    Private Function SaveSc0InfoToFile(ByVal sSpno As String) As String
        Dim sSaveString As String = ""

        Dim oSc0 As New sc0Info
        Dim dTable As DataTable
        sSpno = Replace(sSpno, "'", "''")
        Acc.SetMode(IAccSqliteInterFace.E_SetMode.EReadMode)
        If Acc.meType = DbFactory.DbFactory.DbType.SQLITE Then
            If UCase(XsUse.Para.Scno.Value) = "ALL_" Then
                dTable = Acc.GetDataTable("select  * from zsp0 where spno='" & sSpno & "' limit 0,1", "Table")
            Else
                dTable = Acc.GetDataTable("select  * from sc0 where " & " spno='" & sSpno & "' limit 0,1", "Table")
            End If

        Else
            If UCase(XsUse.Para.Scno.Value) = "ALL_" Then
                dTable = Acc.GetDataTable("select top 1 * from zsp0 where  spno='" & sSpno & "'", "Table")
            Else
                dTable = Acc.GetDataTable("select top 1 * from sc0 where  spno='" & sSpno & "'", "Table")
            End If
        End If

        If dTable Is Nothing Then
            Return "数据问题!没有发现商品,可能被删除！！"
        End If
        If dTable.Rows.Count <= 0 Then
            Return "没有发现商品,可能被删除！！"
        End If
        oSc0.Convert(dTable.Rows(0))
        sSaveString = IxdeTroTools.GetSaveString(oSc0, "*")

        oSc0 = Nothing
        Return sSaveString
    End Function
    ''' <summary>
    ''' 保存现金折扣
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Private Sub SaveXjzkToFile(ByVal sFile As String)
        ' Cash discount rows are numbered from 0, unlike the 1-based numbering of sale items.
        Dim Row As Integer = 0
        For Each oItem As XjZkItemInfo In XjZkItems
            oItem.SaveToFile(sFile, Row)
            Row = Row + 1
        Next
    End Sub
    Private Sub SaveXjzkToMdb(ByVal dRunTable As DataTable)
        Dim Row As Integer = 0

        For Each oItem As XjZkItemInfo In XjZkItems
            oItem.SaveToMdb(dRunTable)
            Row = Row + 1
        Next


    End Sub

    ''' <summary>
    ''' 保存销售卡 
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Private Sub SaveSaleCardToFile(ByVal sFile As String)
        ' Sale cards are numbered from 0 and written through each card's own SaveToFile.
        Dim Row As Integer = 0
        For Each oItem As XsCardItemInfo In SaleCardItems
            oItem.SaveToFile(sFile, Row)
            Row = Row + 1
        Next
    End Sub
    ''' <summary>
    ''' 保存充值卡 
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Private Sub SaveJzCardToFile(ByVal sFile As String)
        ' Writes JzCardItems using the same 0-based row numbering as the sale cards.
        Dim Row As Integer = 0
        For Each oItem As XsCardItemInfo In JzCardItems
            oItem.SaveToFile(sFile, Row)
            Row = Row + 1
        Next
    End Sub

    Private Sub SaveXsfkToFile(ByVal sFile As String)
        Dim Row As Integer = 0
        For Each oItem As XsfkItemInfo In XsFkItems
            oItem.SaveToFile(sFile, Row)
            Row = Row + 1
        Next
    End Sub
    Private Sub SaveXsfkToMdb(ByVal dRunTable As DataTable)
        Dim Row As Integer = 0
        For Each oItem As XsfkItemInfo In XsFkItems
            oItem.SaveToMdb(dRunTable)
            Row = Row + 1
        Next
    End Sub
    ''' <summary>
    ''' Stamps every item with the ny, jqh, sky and lsh values from XsUse, and sets wl to "G";
    ''' the whole-order discounts get the same ny, jqh, sky and lsh.
    ''' </summary>
    Public Sub SyncHfSj()
        For Each oXsItem As XsItemInfo In XsItems
            oXsItem.Xs.ny.value = XsUse.Ny
            oXsItem.Xs.jqh.value = XsUse.Jqh
            oXsItem.Xs.sky.value = XsUse.Sky
            oXsItem.Xs.lsh.value = XsUse.Lsh
            oXsItem.Xs.wl.value = "G"
        Next
        For Each oXjZkItem As XjZkItemInfo In XjZkItems
            oXjZkItem.XjZk.ny.value = XsUse.Ny
            oXjZkItem.XjZk.jqh.value = XsUse.Jqh
            oXjZkItem.XjZk.sky.value = XsUse.Sky
            oXjZkItem.XjZk.lsh.value = XsUse.Lsh
        Next
    End Sub

    ''' <summary>
    ''' 从文件中加载当前的xsset信息
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Public Sub LoadFromFile(ByVal sFile As String, ByVal sLoadMode As String)
        ' A missing file only shows a message and leaves the current sale as it is. Otherwise
        ' ClearMe(True, True) empties the sale first, so the loaders append into empty lists.
        If Not IO.File.Exists(sFile) Then
            MsgBox("需要读入的文件->" & sFile & " 没有被发现!!")
            Exit Sub
        End If

        Me.ClearMe(True, True)
        '读入关键字
        LoadCriticalsFromFile(sFile)

        ' Items must load before the whole-sale discount, because GlobalSale.LoadFromFile is given
        ' XsItems. The whole-sale discount must load before cash discounts, because each of those
        ' is given _GlobalSale.
        Me.LoadXsItemsFromFile(sFile)
        LoadCardFromFile(sFile)
        LoadGlobalSaleSFromFile(sFile)
        LoadXjFromFile(sFile)
        LoadXsFkFromFile(sFile)
        LoadUseTableFromFile(sFile)
        Me.ReShowFromMemory(sLoadMode)
    End Sub

    ''' <summary>
    ''' The load event is raised between the begin calls and the end calls, so the redraw of all
    ''' restored items happens inside one change and delete batch.
    ''' </summary>
    Private Sub ReShowFromMemory(ByVal sLoadMode As String)
        '重新显示所有的XS
        BeginChange("CHANGE")
        AllStateBeginChange("CHANGE")
        AllStateBeginDelete("CHANGE")
        RaiseEvent ELoadXsItemAll(sLoadMode)
        AllStateEndChange("CHANGE")
        AllStateEndDelete("CHANGE")
        EndChange("CHANGE")

    End Sub

    ''' <summary>
    ''' Each key in the "Xsitems" section becomes one item, with Index counting from 0 in file
    ''' order. LoadParentFromFile runs in a second pass, only after every item is already in
    ''' XsItems.
    ''' </summary>
    Private Sub LoadXsItemsFromFile(ByVal sFile As String)
        Dim iNums As Integer = 0
        Dim sKey As String = ""
        Dim oXsItem As XsItemInfo = Nothing
        Dim sIniArea As String = "Xsitems"
        Dim oIndex As Integer = 0

        '读入XSITEM的数量
        '获得段落的加载的数量
        iNums = Ini.NumKeys(sFile, sIniArea)
        If iNums <= 0 Then Exit Sub
        '所有的行都处理一遍
        Dim iCur As Integer
        For iCur = 0 To iNums - 1
            sKey = Ini.GetKey(sFile, sIniArea, iCur)
            oXsItem = New XsItemInfo
            oXsItem.Index = oIndex
            oXsItem.LoadFromFile(sFile, sIniArea, sKey, Me)
            XsItems.Add(oXsItem)
            oIndex = oIndex + 1
        Next
        For Each oXsItem In XsItems
            oXsItem.LoadParentFromFile(sFile)
        Next
    End Sub
    ''' <summary>
    ''' Each key in the "Criticals" section is passed to Critical.LoadFromFile, so criticals are in
    ''' place before any item is read.
    ''' </summary>
    Private Sub LoadCriticalsFromFile(ByVal sFile As String)
        Dim iNums As Integer = 0
        Dim sKey As String = ""
        Dim sIniArea As String = "Criticals"
        '获得段落的加载的数量
        iNums = Ini.NumKeys(sFile, sIniArea)
        If iNums <= 0 Then Exit Sub
        '所有的行都处理一遍
        Dim iCur As Integer
        For iCur = 0 To iNums - 1
            sKey = Ini.GetKey(sFile, sIniArea, iCur)
            Critical.LoadFromFile(sFile, sIniArea, sKey)
        Next
    End Sub
    Private Sub LoadGlobalSaleSFromFile(ByVal sFile As String)
        Dim iNums As Integer = 0
        Dim sKey As String = ""
        Dim sIniArea As String = "GlobalSaleS"
        '获得段落的加载的数量
        iNums = Ini.NumKeys(sFile, sIniArea)
        If iNums <= 0 Then Exit Sub
        '所有的行都处理一遍
        Dim iCur As Integer
        For iCur = 0 To iNums - 1
            sKey = Ini.GetKey(sFile, sIniArea, iCur)
            GlobalSale.LoadFromFile(sFile, sIniArea, sKey, XsItems)
        Next
    End Sub

    ''' <summary>
    ''' Cards restored from the "CardItems" section all go into SaleCardItems.
    ''' </summary>
    Private Sub LoadCardFromFile(ByVal sFile As String)
        Dim iNums As Integer = 0
        Dim sKey As String = ""
        Dim oXsItem As XsCardItemInfo = Nothing
        Dim sIniArea As String = "CardItems"
        Dim oIndex As Integer = 0
        '读入销售信息的数量
        '获得段落的加载的数量
        iNums = Ini.NumKeys(sFile, sIniArea)
        If iNums <= 0 Then Exit Sub
        '所有的行都处理一遍
        Dim iCur As Integer

        For iCur = 0 To iNums - 1
            sKey = Ini.GetKey(sFile, sIniArea, iCur)
            oXsItem = New XsCardItemInfo
            oXsItem.LoadFromfile(sFile, sIniArea, sKey)
            SaleCardItems.Add(oXsItem)
            oIndex = oIndex + 1
        Next
    End Sub


    ''' <summary>
    ''' Each restored cash discount is linked to _GlobalSale while it loads.
    ''' </summary>
    Private Sub LoadXjFromFile(ByVal sFile As String)
        Dim iNums As Integer = 0
        Dim sKey As String = ""
        Dim oXsItem As XjZkItemInfo = Nothing
        Dim sIniArea As String = "XjZkItems"
        '读入销售信息的数量
        '获得段落的加载的数量
        iNums = Ini.NumKeys(sFile, sIniArea)
        If iNums <= 0 Then Exit Sub
        '所有的行都处理一遍
        Dim iCur As Integer

        For iCur = 0 To iNums - 1
            sKey = Ini.GetKey(sFile, sIniArea, iCur)
            oXsItem = New XjZkItemInfo
            oXsItem.LoadFromFile(sFile, sIniArea, sKey, _GlobalSale)
            XjZkItems.Add(oXsItem)
        Next
    End Sub

    Private Sub LoadXsFkFromFile(ByVal sFile As String)
        Dim iNums As Integer = 0
        Dim sKey As String = ""
        Dim oXsItem As XsfkItemInfo = Nothing
        Dim sIniArea As String = "XsfkItems"
        Dim oIndex As Integer = 0
        '读入销售信息的数量
        '获得段落的加载的数量
        iNums = Ini.NumKeys(sFile, sIniArea)
        If iNums <= 0 Then Exit Sub
        '所有的行都处理一遍
        Dim iCur As Integer

        For iCur = 0 To iNums - 1
            sKey = Ini.GetKey(sFile, sIniArea, iCur)
            oXsItem = New XsfkItemInfo

            oXsItem.LoadFromfile(sFile, sIniArea, sKey)
            XsFkItems.Add(oXsItem)
            oIndex = oIndex + 1
        Next
    End Sub
    ''' <summary>
    ''' Each row is written as "column=value" pairs joined by commas, with the trailing comma cut
    ''' off. Columns spno and sl holding 100 and 2 give "spno=100,sl=2" under key Rows_0. The
    ''' product record goes to "Sc0Infos" keyed by spno, so rows that share an spno write the same
    ''' key.
    ''' </summary>
    Private Sub SaveUseTableToFile(ByVal sFile As String)
        '将USETABLE写入INI

        Dim sTmp As String = ""
        Dim Row As Integer = 0
        Dim oRow As DataRow
        Dim oColumn As DataColumn
        Dim sSaveString As String
        With _UseTable
            For Each oRow In _UseTable.Rows
                sTmp = ""
                For Each oColumn In _UseTable.Columns
                    sTmp = sTmp & oColumn.ColumnName & "=" & oRow(oColumn).ToString & ","
                Next
                If sTmp.Length > 0 Then
                    sTmp = Mid(sTmp, 1, sTmp.Length - 1)
                End If
                GetS.WIni(sFile, "UseTable", "Rows_" & Row.ToString, sTmp)
                sSaveString = SaveSc0InfoToFile(oRow("spno"))
                GetS.WIni(sFile, "Sc0Infos", oRow("spno"), sSaveString)
                Row = Row + 1
            Next
        End With

    End Sub

    ''' <summary>
    ''' Each Rows_n entry is parsed by IxdeTroTools into UseTable. The "Sc0Infos" section is not
    ''' read here.
    ''' </summary>
    Private Sub LoadUseTableFromFile(ByVal sFile As String)
        Dim iNums As Integer = 0
        Dim sKey As String
        Dim sIniArea As String = "UseTable"
        '获得段落的加载的数量
        iNums = Ini.NumKeys(sFile, sIniArea)
        If iNums <= 0 Then Exit Sub
        '所有的行都处理一遍
        Dim iCur As Integer
        With _UseTable
            For iCur = 0 To iNums - 1
                sKey = Ini.GetKey(sFile, sIniArea, iCur)
                IxdeTroTools.SetRowValueFromString(sFile, sIniArea, sKey, UseTable)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Serializes the whole object as XML, with "MyObj" as the default namespace declared under an
    ''' empty prefix. StreamWriter creates the file or overwrites it. Errors are logged and shown.
    ''' </summary>
    Public Sub WriteCx(ByVal sFile As String)
        Dim xns As New System.Xml.Serialization.XmlSerializerNamespaces
        Dim mSettings As New XmlWriterSettings
        Dim mStream As New IO.StreamWriter(sFile)
        Try
            Dim oX As New System.Xml.Serialization.XmlSerializer(GetType(XsSetInfo), "MyObj")
            xns.Add("", "MyObj")
            oX.Serialize(mStream, Me, xns)
            mStream.Close()
            mStream.Dispose()
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        Finally
            If mStream IsNot Nothing Then
                mStream.Close()
                mStream.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Returns a new deserialized instance and does not change Me. It returns Nothing after any
    ''' error, including a missing file, since FileMode.Open throws when the file does not exist.
    ''' </summary>
    Public Function LoadCx(ByVal sFile As String) As XsSetInfo
        Try
            Using oDs As New IO.FileStream(sFile, IO.FileMode.Open)
                Dim oX As New System.Xml.Serialization.XmlSerializer(GetType(XsSetInfo), "MyObj")
                Return oX.Deserialize(oDs)
            End Using
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        End Try
        Return Nothing
    End Function



    ''' <summary>
    ''' Checks run in this order: there is a sale, the current item is set, the quantity is above 0,
    ''' the gift password is correct, the item has no discount or promotion states, and its ifzs
    ''' flag is "Y". The password is asked before the state and flag checks.
    ''' </summary>
    Public Sub ZsSp()
        If NoXs() Then XsUse.DisplayText = "赠送操作错误!!无销售!!" : Exit Sub
        If NowXs Is Nothing Then
            XsUse.DisplayText = "赠送销售数据指针指向错误!!"
            Exit Sub
        End If
        If NowXs.Xs.xssl.value <= 0 Then
            XsUse.DisplayText = "销售数量为负数或0,因此不能进行【赠送】!"
            Exit Sub
        End If
        If Not Me.GetPasswordIfOk(XsUse.Para.zsPassword.Value, "请输入【赠送】密码") Then XsUse.DisplayText = "密码输入错误!!" : Exit Sub
        If NowXs.State.M_State.Count > 0 Then
            RaiseEvent ShowVipFormFix("赠送检测", "此商品已经进行了其他折扣或促销，不能赠送!", "", False)
            XsUse.DisplayText = "此商品已经进行了其他折扣或促销，不能赠送!"
            Exit Sub
        End If
        If NowXs.Sc0.ifzs.value <> "Y" Then
            RaiseEvent ShowVipFormFix("赠送检测", "此商品在系统中不允许赠送", "", False)
            Exit Sub
        End If

        ' The gift turns the whole line amount into discount, so xsje 25 becomes zkje -25 and xsje
        ' 0, and both cost prices are zeroed. The state batch begins in "NOCHANGE" mode but ends
        ' in "CHANGE" mode.
        BeginChange("CHANGE")
        AllStateBeginChange("NOCHANGE")
        AllStateBeginDelete("NOCHANGE")

        NowXs.Xs.zkje.value = 0 - NowXs.Xs.xsje.value
        NowXs.Xs.xsje.value = 0
        NowXs.Xs.bz.value = "赠送"
        NowXs.Xs.jhj.value = 0
        NowXs.Xs.pjjhj.value = 0

        If NowXs.State.M_State.Count > 0 Then
            NowXs.State.StateChangedAll("NOCHANGE")
        End If
        AllStateEndChange("CHANGE")
        AllStateEndDelete("CHANGE")
        EndChange("CHANGE")

    End Sub

End Class
