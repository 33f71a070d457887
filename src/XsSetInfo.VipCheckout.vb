Imports System.IO.Compression
Imports System.io
Imports Microsoft.VisualBasic
Imports System.Data

Partial Public Class XsSetInfo
    Implements IDisposable








  
   

  
    ''' <summary>
    ''' 处理售中的数据的时候，要MakeSc....销售项目
    ''' </summary>
    ''' <param name="sId"></param>
    ''' <param name="oXsitem"></param>
    ''' <param name="nOldPointSl"></param>
    ''' <param name="nSetPointsl"></param>
    ''' <remarks></remarks>
    Public Sub SetMeXpointSl(ByVal sId As String, ByVal oXsitem As XsItemInfo, _
                             ByVal nOldPointSl As Decimal, _
                             ByVal nSetPointsl As Decimal, ByVal sGuid As String)
        ' Walks every promotion on the line and matches its MODE to sId without regard to case.
        ' Only entries whose XpointSl still equals nOldPointSl get the new count and sGuid. For
        ' example, with old 2 and new 3, entries that hold 1 stay as they are.
        For Each oc In oXsitem.CxList
            If UCase(oc.Critical.GetCxMode("MODE")) = UCase(sId) Then
                '设定次数或数量.
                If oc.XpointSl = nOldPointSl Then
                    oc.XpointSl = nSetPointsl
                    oc.Guid = sGuid
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Takes the same steps as SetMeXpointSl: entries of the line whose MODE equals sId
    ''' (case-insensitive) and whose XpointSl is still nOldPointSl take nSetPointsl and sGuid.
    ''' </summary>
    Public Sub SetMeNXpointSl(ByVal sId As String, ByVal oXsitem As XsItemInfo, _
                                ByVal nOldPointSl As Decimal, _
                                ByVal nSetPointsl As Decimal, ByVal sGuid As String)
        For Each oc In oXsitem.CxList
            If UCase(oc.Critical.GetCxMode("MODE")) = UCase(sId) Then
                '设定次数或数量.
                If oc.XpointSl = nOldPointSl Then
                    oc.XpointSl = nSetPointsl
                    oc.Guid = sGuid
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' 移除所有属性编号=SId的多个属性(因为可以选择相同的)==
    ''' </summary>
    ''' <param name="sId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveAllCxState(ByVal sId As String, ByVal oItem As XsItemInfo)
        Dim i As Integer = 0
        ' Runs from the last index down because DeleteMState takes entries out of M_State while
        ' the loop runs. Going backwards keeps every index that is still to be visited pointing at
        ' the same entry.
        For i = oItem.State.M_State.Count - 1 To 0 Step -1
            If UCase(oItem.State.M_State(i).CxMode) = UCase(sId) Then
                ' RemoveCxState and ReSetDelState both read the entry at i, so they must run
                ' before DeleteMState removes it and shifts the list.
                oItem.RemoveCxState(oItem.State.M_State(i).CxState)
                ReSetDelState(oItem, oItem.State.M_State(i))
                oItem.State.DeleteMState(oItem.State.M_State(i), "NOCHANGE")
            End If
        Next
    End Sub
  
    ''' <summary>
    ''' Hands the four arguments to whatever listens on ShowVipFormFix and returns "OK" whatever the
    ''' listener does. With no As clause the function returns Object.
    ''' </summary>
    Public Function show_Fix_msg(ByVal sTitle As String, ByVal sShow As String, ByVal sMode As String, ByVal dClose As Boolean)
        RaiseEvent ShowVipFormFix(sTitle, sShow, sMode, dClose)
        Return "OK"
    End Function


   

    ''' <summary>
    ''' False when there is no card list or it is empty. The 0 returned in the Else branch converts
    ''' to False.
    ''' </summary>
    Public Function have_vip() As Boolean
        If _SaleCardItems Is Nothing Then Return False
        If _SaleCardItems.Count > 0 Then
            Return True
        Else
            Return 0
        End If
    End Function

   
    ''' <summary>
    ''' Posts the member part of the sale to the server. It checks for a card and its password,
    ''' builds the sub-table, zips it and sends it. A reply of up to two bytes is a status code, and
    ''' a longer reply is a zipped table of remaining balances. It returns True only when the server
    ''' answers OK or sends back a table named OK.
    ''' </summary>
    Public Function VipJzSub() As Boolean
        '进行VIP结算
        _HaveVipJz = False

        ' With no member card there is nothing to post, so the sale may settle and the method
        ' answers True.
        If checkHaveVip() = False Then Return True

        '校验密码
        If checkVipPassword() = False Then
            RaiseEvent ShowVipFormFix("Vip消费密码验证", "【消费密码】输入【错误】!!", "", False)
            Return False
        End If

        ' _HaveVipJz is set as soon as the password passes, before the server answers, so it stays
        ' True even when the post fails below.
        _HaveVipJz = True
        ' The balance totals start from zero here. MakeAllSyVipInfo refills them, and
        ' AddItemIntoVipSubTab adds the points of this sale into VipNowJf.
        XsUse.VipAllJf = 0
        XsUse.VipSyje = 0
        XsUse.VipSycs = 0
        XsUse.VipNowJf = 0

        Dim dSubTab As DataTable = Nothing
        Dim AsV As New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim dRetTab() As Byte = Nothing
        Dim zipdata() As Byte
        ' The literal "P" is turned into bytes with the system default encoding and passed as
        ' yymode.
        Dim yymode() As Byte = System.Text.Encoding.Default.GetBytes("P")
        Dim sztmp As String = ""

        '消费密码校验通过
        Try
            dSubTab = CreateJzSubDataTable()
            AddItemIntoVipSubTab(dSubTab)
            zipdata = ZipDataTable(dSubTab)
            ' Fills the template with the same XsUse values that go to the server, so the log line
            ' can be matched to the call.
            sztmp = "Sc={sc},skj={skj},sky={sky},ny={ny},lsh={lsh},onlyid={onlyid}"
            sztmp = Replace(sztmp, "{sc}", XsUse.Sc)
            sztmp = Replace(sztmp, "{skj}", XsUse.Skj)
            sztmp = Replace(sztmp, "{sky}", XsUse.Sky)
            sztmp = Replace(sztmp, "{ny}", XsUse.Ny)
            sztmp = Replace(sztmp, "{lsh}", XsUse.Lsh)
            sztmp = Replace(sztmp, "{onlyid}", XsUse.Guidstring)
            smartOneLight.Tools.Write_Log(sztmp, "vip", 1024000L, "APP")
            ' The server call gets the XsUse keys of the sale, yymode and the zipped sub-table,
            ' and returns raw bytes.
            dRetTab = AsV.VipJzSub(XsUse.Sc, XsUse.Skj, XsUse.Sky, XsUse.Ny, XsUse.Lsh, XsUse.Guidstring, yymode, zipdata)
        Catch ex As Exception
            ' Any exception while building, zipping or calling is logged and shown, and the sale
            ' is refused.
            WriteError(ex, "")
            smartOneLight.Tools.ShowErr(ex, "")
            Return False
        End Try

        ' 检查返回值
        If dRetTab Is Nothing Then
            ' A Nothing reply is treated as a network failure and the sale is refused.
            RaiseEvent ShowVipFormFix("VIP", "网络发生错误!!", "", False)
            XsUse.DisplayText = "网络发生错误!!"
            Return False
        Else
            ' 检查返回内容长度
            If dRetTab.Length <= 2 Then
                ' Short replies are decoded with the default encoding. "OK" is the only success
                ' code. "NO", "HV", "FF" and any other code each show a message and refuse the
                ' sale.
                Select Case System.Text.Encoding.Default.GetString(dRetTab)
                    Case "NO"
                        XsUse.DisplayText = "服务器处理会员数据出错!!"
                        RaiseEvent ShowVipFormFix("VIP", "服务器处理会员数据出错!!", "", False)
                        Return False
                    Case "OK"
                        XsUse.DisplayText = "会员数据处理成功!!"
                        ' On this path no table comes back, so the balance totals stay at the
                        ' zeros set before the call.
                        Return True
                    Case "HV"
                        XsUse.DisplayText = "网络中存在相同的未提交的会员信息!!"
                        RaiseEvent ShowVipFormFix("VIP", "网络中存在相同的未提交的会员信息!!", "", False)
                        Return False
                    Case "FF"
                        XsUse.DisplayText = "网络没有正常连接!!"
                        RaiseEvent ShowVipFormFix("VIP", "网络没有正常连接!!", "", False)
                        Return False
                    Case Else
                        XsUse.DisplayText = "不能识别的错误号:" + System.Text.Encoding.Default.GetString(dRetTab)
                        RaiseEvent ShowVipFormFix("VIP", "不能识别的错误号:" + System.Text.Encoding.Default.GetString(dRetTab), "", False)
                        Return False
                End Select
            Else
                '将取得的数据集进行解压.
                dSubTab = AsV.UnZipDataTable(dRetTab)
                '检查返回的表名是否可正常识别
                If UCase(dSubTab.TableName) = "OK" Then
                    ' Copies the remaining counts, amounts and points from the reply into XsUse.
                    MakeAllSyVipInfo(dSubTab)
                Else
                    XsUse.DisplayText = "服务器检测到会员信息错误"
                    RaiseEvent ShowVipFormFix("VIP检测", "金额/次数可能不足，因网络原因造成的多次结账,请查询余额并报告公司!!", "", False)
                    Return False
                End If
                ' The reply table is disposed only on the success path. The failure branch returns
                ' before this line.
                dSubTab.Dispose()
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Each reply row carries mode (C count, J amount, F points), je, id and QH. Rows whose QH is
    ''' "H" add to VipSycs, VipSyje or VipAllJf. Any other QH adds to the matching Q total, which
    ''' this method does not reset first. Val turns je into a number and gives 0 when it starts with
    ''' no digits.
    ''' </summary>
    Private Sub MakeAllSyVipInfo(ByVal dSyTable As DataTable)
        Dim sGroup As String = ""
        Dim sFee As String = ""
        XsUse.VipAllJf = 0
        XsUse.VipSyje = 0
        XsUse.VipSycs = 0
        Dim sId As String = ""
        ''QH 区号
        Dim sQH As String = ""

        ''使用已处理数据的列表
        Dim sSyList As New System.Collections.Generic.List(Of String)
        Dim sLookNowKey As String = ""

        For Each ory As DataRow In dSyTable.Rows
            sGroup = ory.Item("mode")
            sFee = ory.Item("je")
            sId = ory.Item("id")
            ''QH 区号
            sQH = ory.Item("QH")
            ' The key joins mode, QH and id, so a repeated row is counted once. For example, rows
            ' (J,H,1,50), (J,H,1,50) and (J,Q,2,30) give VipSyje 50 and VipSyjeQ 30.
            sLookNowKey = sGroup & sQH & "," & sId
            If sSyList.IndexOf(sLookNowKey) <> -1 Then
                '' 已经处理过
            Else
                Select Case sGroup
                    Case "C" ''计次
                        If UCase(sQH) = "H" Then
                            XsUse.VipSycs += Val(sFee)
                        Else
                            XsUse.VipSycsQ += Val(sFee)
                        End If
                    Case "J" ''金额
                        If UCase(sQH) = "H" Then
                            XsUse.VipSyje += Val(sFee)
                        Else
                            XsUse.VipSyjeQ += Val(sFee)
                        End If
                    Case "F" ''积分
                        If UCase(sQH) = "H" Then
                            XsUse.VipAllJf += Val(sFee)
                        Else
                            XsUse.VipJfQ += Val(sFee)
                        End If
                End Select
                ''已经处理过的列表
                sSyList.Add(sLookNowKey)
            End If
        Next
        sSyList.Clear()
    End Sub

    ''' <summary>
    ''' Fills the sub-table in this order: a main-card marker row, one XS row for each points entry
    ''' of the first sale card, one row for each member payment line, then the ask rows for each
    ''' card involved. The ask rows must come last because AddVipSubTabAskRow looks at the rows
    ''' already added.
    ''' </summary>
    Private Sub AddItemIntoVipSubTab(ByRef vipSubTab As DataTable)
        Dim sGroup As String = ""
        Dim row As DataRow = Nothing
        If _SaleCardItems.Count > 0 Then
            ' A card whose Q_Z is "O" first gets a marker row with MainList, Maintype and zero
            ' amounts.
            If _SaleCardItems(0).Q_Z = "O" Then '这个时候，加一条
                row = vipSubTab.NewRow()
                row.Item("note") = "Ver:20121101" ''主分主类
                row.Item("mode") = "XS" '这是jz时候xs/ly/jz 都是存储的这个jz....
                row.Item("tag") = "O" ''O/Q主卡..
                row.Item("vipid") = _SaleCardItems(0).Card.id.value
                row.Item("pid") = _SaleCardItems(0).Yw_Group.id.value
                row.Item("ywlistid") = "MainList"
                row.Item("viptype") = "Maintype"
                row.Item("je") = 0 '点击这个金额.
                row.Item("je1") = 0 '点击这个金额.
                vipSubTab.Rows.Add(row)
            End If

            ' Only 积分 entries of the first card become rows. je comes from je1, je1 comes from
            ' value1, and value1 is also added to VipNowJf.
            For Each ywLists As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
                sGroup = GetVipType(ywLists)
                Select Case UCase(sGroup)
                    Case UCase("积分")
                        row = vipSubTab.NewRow()
                        row.Item("note") = "Ver:20121101" ''主分主类
                        row.Item("mode") = "XS" '这是jz时候xs/ly/jz 都是存储的这个jz....
                        row.Item("tag") = _SaleCardItems(0).Q_Z ''O/Q主卡..副卡
                        row.Item("vipid") = _SaleCardItems(0).Card.id.value
                        row.Item("pid") = _SaleCardItems(0).Yw_Group.id.value
                        row.Item("ywlistid") = ywLists.id.value
                        row.Item("viptype") = ywLists.type.value
                        row.Item("je") = Val(ywLists.je1.value.ToString) '点击这个金额.
                        row.Item("je1") = Val(ywLists.value1.value.ToString) '点击这个金额.
                        XsUse.VipNowJf += ywLists.value1.value.ToString
                        vipSubTab.Rows.Add(row)
                    Case Else
                        '不显示微积分.
                        Continue For
                End Select

            Next
        End If
        For Each XsFk As XsfkItemInfo In XsFkItems
            If XsFk.Vip Is Nothing Then
                Continue For ''添加返回支付方式
            Else
                ' A payment line made by AddVipFk carries a card built for that line, and its
                ' first entry decides the row. The row starts as JZ with zero amounts until the
                ' Select below sets them.
                sGroup = GetVipType(XsFk.Vip.Yw_lists(0))
                row = vipSubTab.NewRow()
                row.Item("note") = "Ver:20121101" ''主分主类
                row.Item("mode") = "JZ" '这是jz时候xs/ly/jz 都是存储的这个jz....
                row.Item("tag") = XsFk.Vip.Q_Z ''O/Q主卡..副卡
                row.Item("pid") = XsFk.Vip.Yw_Group.id.value
                row.Item("vipid") = XsFk.Vip.Card.id.value
                row.Item("ywlistid") = XsFk.Vip.Yw_lists(0).id.value
                row.Item("viptype") = XsFk.Vip.Yw_lists(0).type.value
                row.Item("je") = 0   '点击这个金额.
                row.Item("je1") = 0 '点击这个金额.
                ' 领用, 计次 and 套餐 become LY rows with the paid amount. 支付, 现金卡 and 代金 stay JZ with
                ' the paid amount. 积分 becomes an XS row with je1 and value1 and adds value1 to
                ' VipNowJf. Any other kind keeps JZ with zero amounts.
                Select Case UCase(sGroup)
                    Case UCase("领用"), UCase("计次"), UCase("套餐")
                        ''微copy值
                        row.Item("mode") = "LY" '这是jz时候xs/ly/jz 都是存储的这个jz....
                        row.Item("je") = XsFk.Xsfk.fkje.value
                        ''
                    Case UCase("支付"), UCase("现金卡"), UCase("代金")
                        ''微copy值
                        row.Item("mode") = "JZ" '这是jz时候xs/ly/jz 都是存储的这个jz....
                        row.Item("je") = XsFk.Xsfk.fkje.value
                        ''
                    Case UCase("积分")
                        row.Item("mode") = "XS" '这是jz时候xs/ly/jz 都是存储的这个jz....
                        row.Item("je") = XsFk.Vip.Yw_lists(0).je1.value
                        row.Item("je1") = XsFk.Vip.Yw_lists(0).value1.value
                        XsUse.VipNowJf += XsFk.Vip.Yw_lists(0).value1.value
                        ''
                    Case Else
                End Select
                vipSubTab.Rows.Add(row)
            End If
        Next
        '如果有积分 -- 还要添加一个 询问==
        '因为积分 折扣 是自动替换的. ==
        If _SaleCardItems.Count > 0 Then
            For Each ywLists As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
                ' Called once per entry, always with the same card id. After the first call the
                ' ask rows exist: "支付.询问" splits to 支付 and "积分.询问" to 积分. Later calls therefore
                ' find both kinds and add nothing. A card with no entries gets no ask rows from
                ' this loop.
                AddVipSubTabAskRow(vipSubTab, _SaleCardItems(0).Card.id.value)
            Next
        End If

        '在后面添加一个询问 -- 
        For Each XsFk As XsfkItemInfo In XsFkItems
            If XsFk.Vip Is Nothing Then
                Continue For ''添加返回支付方式
            Else
                ' The same rule holds for the cards on payment lines, so a card that shows up
                ' twice still gets at most one pair of ask rows.
                AddVipSubTabAskRow(vipSubTab, XsFk.Vip.Card.id.value)
            End If
        Next
        ' Marks every added row as unchanged before the table is serialized.
        vipSubTab.AcceptChanges()
    End Sub

    ''' <summary>
    ''' For one card id (matched without regard to case), this adds a "支付.询问" row when none of its
    ''' rows is a 支付, 现金卡 or 代金 kind, and a "积分.询问" row when none is 积分. Both rows have mode and tag
    ''' "?", an empty pid and ywlistid, and zero amounts. For example, a card with only a 积分 XS row
    ''' gets just the 支付.询问 row.
    ''' </summary>
    Private Sub AddVipSubTabAskRow(ByRef dSubTab As DataTable, ByVal sCardId As String)
        Dim IsFind As Boolean = False  '是否有支付
        Dim IsFind2 As Boolean = False  '是否有积分

        Dim sGroup As String = ""
        For Each _tmprow As DataRow In dSubTab.Rows
            If UCase(_tmprow.Item("vipid")) <> UCase(sCardId) Then Continue For
            sGroup = _tmprow.Item("viptype").ToString.Split(".")(0)
            Select Case sGroup
                Case "积分"
                    IsFind2 = True
                Case "支付", "现金卡", "代金"
                    IsFind = True
                Case Else
            End Select
            ' "=" binds tighter than And, so this reads as IsFind And (IsFind2 = True). The scan
            ' stops once both kinds are found and nothing is added.
            If IsFind And IsFind2 = True Then Exit Sub
        Next

        If IsFind = False Then
            Dim row As DataRow = dSubTab.NewRow()
            row.Item("note") = "Ver:20131224" ''主分主类
            row.Item("mode") = "?"   '这个询问卡，ipad要使用的.
            row.Item("tag") = "?"     ''O/Q主卡..副卡
            row.Item("pid") = "" ''頂層卡
            row.Item("vipid") = sCardId ''vip表中的vipid
            row.Item("ywlistid") = "" ''也是頂層卡..
            row.Item("viptype") = "支付" & "." & "询问"
            row.Item("je") = 0   '询问卡：如果金额是0，支付/积分,否则--金额=实际支付金额
            row.Item("je1") = 0 '
            dSubTab.Rows.Add(row)
        End If

        If IsFind2 = False Then
            Dim row As DataRow = dSubTab.NewRow()
            row.Item("note") = "Ver:20131224" ''主分主类
            row.Item("mode") = "?"   '这个询问卡，ipad要使用的.
            row.Item("tag") = "?"     ''O/Q主卡..副卡
            row.Item("pid") = "" ''頂層卡
            row.Item("vipid") = sCardId ''vip表中的vipid
            row.Item("ywlistid") = "" ''也是頂層卡..
            row.Item("viptype") = "积分" & "." & "询问"
            row.Item("je") = 0   '询问卡：如果金额是0，支付/积分,否则--金额=实际支付金额
            row.Item("je1") = 0 '
            dSubTab.Rows.Add(row)
        End If
        dSubTab.AcceptChanges()
    End Sub

    ''' <summary>
    ''' 通过售中添加时候就已经处理的有什么支付类和销售类vip.然后再计算.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function checkPqinXsItem() As Boolean
        Dim sYwListId As String = ""
        ' Reads the first sale card without checking it, so the card list must hold at least one
        ' card before this is called.
        Dim sCardId As String = _SaleCardItems(0).Card.id.value
        Dim sListCardId As String = ""
        Dim sSubVipId As String = ""
        Dim bfindLs As Boolean = False
        '遍历Vip组明细.
        For Each yw_lst As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            sYwListId = yw_lst.id.value
            For Each XsFk As XsfkItemInfo In XsFkItems
                If XsFk.Vip Is Nothing Then
                    Continue For ''添加返回支付方式
                Else
                    sListCardId = XsFk.Vip.Yw_lists(0).id.value
                    sSubVipId = XsFk.VipId
                    ' A match needs the payment line's VipId to be the sale card's id and its
                    ' first entry id to be this entry's id, both compared without regard to case.
                    If UCase(sCardId) = UCase(sSubVipId) And UCase(sYwListId) = UCase(sListCardId) Then
                        '找到了要参考的已添加的 属于售中的vip卡 -- 
                        bfindLs = True
                        Exit For
                    End If
                End If
            Next
            If bfindLs = True Then
                ' The inner Exit For leaves only the payment loop, so this second exit is what
                ' stops the outer loop on the first match.
                Exit For
            End If
        Next

        Return bfindLs

    End Function

    Private Function ZipDataTable(ByVal dTab As DataTable) As Byte()
        Dim ms As New IO.MemoryStream()
        Dim bSaleZipData As Byte() = Nothing
        Try
            ' Binary remoting format makes the DataTable serialize in binary form rather than as
            ' XML before it is gzipped.
            dTab.RemotingFormat = SerializationFormat.Binary
            Dim bf As Runtime.Serialization.Formatters.Binary.BinaryFormatter = _
                New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            bf.Serialize(ms, dTab)
            Dim bt() As Byte = ms.ToArray()
            Dim we As Int32 = bt.Length
            Dim msZ As New IO.MemoryStream
            ' leaveOpen True keeps msZ usable after the gzip stream closes. Closing the gzip
            ' stream writes its last block and trailer, so it must close before msZ is read.
            Dim DeflateS As New GZipStream(msZ, CompressionMode.Compress, True)
            DeflateS.Write(bt, 0, we)
            DeflateS.Close()
            ms.Close()
            msZ.Close()
            ' MemoryStream.ToArray still returns the bytes after Close.
            bSaleZipData = msZ.ToArray
            Return bSaleZipData
        Catch ex As Exception
            ' On any failure the error is logged and shown, and the Nothing result goes back to
            ' the caller unchanged.
            WriteError(ex, "")
            smartOneLight.Tools.ShowErr(ex, "")
        End Try
        Return bSaleZipData
    End Function

    ''' <summary>
    ''' Builds the unnamed ten-column table that AddItemIntoVipSubTab fills. je and je1 are Decimal,
    ''' so the numbers from Val and the payment amounts are stored as decimals. The other columns
    ''' are strings.
    ''' </summary>
    Private Function CreateJzSubDataTable() As DataTable
        Dim RetTab As New DataTable
        Dim col As DataColumn
        '增加对应的行====
        col = New DataColumn("mode", GetType(String))
        RetTab.Columns.Add(col)
        col = New DataColumn("tag", GetType(String))
        RetTab.Columns.Add(col)
        col = New DataColumn("pid", GetType(String))
        RetTab.Columns.Add(col)
        col = New DataColumn("ywlistid", GetType(String))
        RetTab.Columns.Add(col)
        col = New DataColumn("vipid", GetType(String))
        RetTab.Columns.Add(col)
        col = New DataColumn("viptype", GetType(String))
        RetTab.Columns.Add(col)
        col = New DataColumn("je", GetType(Decimal))
        RetTab.Columns.Add(col)
        col = New DataColumn("je1", GetType(Decimal))
        RetTab.Columns.Add(col)
        col = New DataColumn("mark", GetType(String))
        RetTab.Columns.Add(col)
        col = New DataColumn("note", GetType(String))
        RetTab.Columns.Add(col)

        Return RetTab
    End Function

End Class
