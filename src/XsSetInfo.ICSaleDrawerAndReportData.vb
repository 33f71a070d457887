Imports smartOneLight
Imports ProcInfoClass
Imports System.Data

Partial Public Class XsSetInfo


#Region "会员IC 处理"

    '把卡内的金额更新到mdb 库中
    Private Function Update4442Ok(ByVal oIC As ICCard_APP.ICProperty) As String
        ' The result is a message string: "OK" on success, otherwise Chinese error text for the
        ' caller to show.
        If oIC Is Nothing Then Return "没有发现卡实例"
        ' Each call gets a fresh GUID, so every logged upgrade row carries a unique id.
        Dim onlyid As String = System.Guid.NewGuid.ToString
        Dim nowticks As String = Format(Date.Now, "HH:mm:ss")

        Dim sInsertTmp As String = ""
        Dim sInsert As String = ""
        Try
            ' The template uses {name} placeholders. Text columns are quoted, but je, je1 and je2
            ' are left unquoted, so their replacements must be numeric text.
            sInsertTmp = "insert  into XsVipSub_u([mode],[tag],[ywgroupid],[vipid],[bz],[sc],[ny],[ctime],[lsh],[jqh],[sky],[viptype],[ywlistid],[je],[je1],[je2],[chgdate],[chgtime],[onlyid]) values "
            sInsertTmp += "('{mode}','{tag}','{ywgroupid}','{vipid}','{bz}','{sc}','{ny}','{ctime}','{lsh}','{jqh}','{sky}','{viptype}','{ywlistid}',{je},{je1},{je2},'{chgdate}','{chgtime}','{onlyid}')"
            sInsert = sInsertTmp
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ywgroupid}", "IC")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{mode}", "UP")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{tag}", "I")
            ' Single quotes in the member id are doubled so the id cannot close the SQL string
            ' literal early.
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{vipid}", Replace(oIC.vipInfo.vipId, "'", "''"))
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{bz}", "IC")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{sc}", XsUse.Sc)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ny}", XsUse.Ny)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ctime}", nowticks)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{lsh}", XsUse.Lsh)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{jqh}", XsUse.Jqh)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{sky}", XsUse.Sky)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{onlyid}", onlyid)

            ' chgdate and chgtime receive the literal tokens CHGDATE and CHGTIME rather than the
            ' current date and time.
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{chgdate}", "CHGDATE")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{chgtime}", "CHGTIME")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{onlyid}", onlyid)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{viptype}", "升级V1")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ywlistid}", "升级提示")
            ' je logs the card's remaining stored value and je1 its total points, while je2 is
            ' fixed at zero.
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je}", oIC.VipCash.Cash_data_Syje.ToString)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je1}", oIC.VipHy.Hy_data_TotalJf.ToString)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je2}", "0.00")
            ' The same insert runs twice, first with the connection in Log mode and then in Acc
            ' mode, so the row lands in both stores. The connection is left in Acc mode
            ' afterwards.
            AccXs.SetMode(IAccSqliteInterFace.E_SetMode.Log)
            AccXs.RunSqlIud(sInsert)
            AccXs.SetMode(IAccSqliteInterFace.E_SetMode.Acc)
            AccXs.RunSqlIud(sInsert)
            Return "OK"
        Catch ex As Exception
            Tools.ShowErr(ex, "")
            Return "保存升级信息出现错误!!"
        End Try
    End Function

    ''' <summary>
    ''' Ids are compared as strings, not numbers. For example, "77771234" lies between "77770001"
    ''' and "77779999" and returns True, while "77780000" sorts after "77779999" and returns False.
    ''' Because the order is textual, a longer id such as "777700015" also passes.
    ''' </summary>
    Public Function check_IC_to_Vip(ByVal sVip_Id As String) As Boolean
        If sVip_Id >= "77770001" And sVip_Id <= "77779999" Then Return True
        If sVip_Id >= "88880001" And sVip_Id <= "88889999" Then Return True
        Return False
    End Function

    Public Sub ICCard_Sale()
        ' The sale stops here when the IC card type setting is "不启用", since a card cannot be read
        ' without a configured type.
        If XsUse.Para.ICCardType.Value = "不启用" Then
            ShowFormFix("IC卡", "没有启用IC不能使用【IC卡结账】功能", "", False)
            Exit Sub
        End If

        ' Records whether lines were already on the sale before the card was read, so checkout can
        ' be re-entered once member pricing has been applied to them.
        Dim isBigSale As Boolean = False
        If XsItems.Count > 0 Then isBigSale = True '是否结账模式
        ' Only one card is allowed per sale. A second read is refused while a card is active, and
        ' the operator is told to cancel all items first.
        If Xs_IC_Card IsNot Nothing Then
            RaiseEvent ShowVipFormFix("IC卡会员", "已经打卡，如果想换卡，请先取消所有商品！", "", False)
            XsUse.DisplayText = "已经打卡，如果想换卡，请先取消所有商品！"
            Exit Sub
        End If
        Dim oVipInfo As New ICCard_APP.ICProperty
        ' ScanIC_Card fills oVipInfo from the reader. If the read fails, the card object is
        ' dropped and nothing changes.
        If ScanIC_Card(oVipInfo, True) = False Then
            oVipInfo = Nothing
            Exit Sub
        End If
        ' Ids in the VIP number ranges are not handled as IC cards. The card object is discarded
        ' and the id goes to ScanVip with "JZ" in checkout mode or "XS" otherwise, with "XS" as
        ' the default.
        If check_IC_to_Vip(oVipInfo.vipInfo.vipId) = True Then
            Dim modetmp As String = "XS"
            Dim sTmpVipId As String = oVipInfo.vipInfo.vipId
            oVipInfo = Nothing
            Xs_IC_Card = Nothing
            Select Case XsMode
                Case XsSetInfo.UiMode.JzMode
                    modetmp = "JZ"
                Case XsSetInfo.UiMode.SaleMode
                    modetmp = "XS"
            End Select
            ScanVip(modetmp, sTmpVipId)
            Exit Sub
        Else
            ' Any other id makes the scanned card the sale's active card for all later IC steps.
            Xs_IC_Card = oVipInfo
        End If

        ' IC_Card_Mode is set on XsUse to mark that this sale is running with an IC card.
        XsUse.IC_Card_Mode = True '把状态改成IC卡状态??
        '****************Test*****************************
        MakeDebugVipInfo(Xs_IC_Card)
        '*************************************************


        XsUse.show_ICCardInfo(Xs_IC_Card)
        ' Every line already on the sale gets the member price and tier discount applied
        ' retroactively.
        For Each oXsItem In XsItems
            StartICSale(oXsItem)
        Next
        ' If the sale already had lines, checkout is resumed through JZMore with the new discounts
        ' in place.
        If isBigSale = True Then
            JZMore(False)
        End If
    End Sub

    '纯IC卡消费?
    Public Sub StartICSale(ByVal oXsItem As XsItemInfo) '本代码主要是加积分和处理折扣
        ' Without an active card, the line is left unchanged.
        If Xs_IC_Card Is Nothing Then Exit Sub
        Dim old_jgDp As Decimal = 0

        Dim jgDp As Decimal = 0
        Dim jsHjje As Decimal = 0
        Dim xfJe As Decimal = 0
        Dim allZkJe As Decimal = 0

        ' Totals are recomputed first so the tier discount below is based on the sale total as it
        ' currently stands.
        JsXsHj()
        jsHjje = Hjje(HjMode.XS)

        '处理打折和价格保护折扣......
        If Xs_IC_Card.VipGm.vipIf_Hy = True Then
            If Xs_IC_Card.VipHy.Hy_Info_ifHyj = True Then
                ' A member price of zero means the item has none, so no price discount is applied
                ' to it.
                If CDbl(oXsItem.Sc0.hyj.value.ToString) <> 0 Then
                    '[不管用原价还是现价]都按原价打会员折扣
                    jgDp = (oXsItem.Sc0.lsj.value - oXsItem.Sc0.hyj.value) * oXsItem.Xs.xssl.value
                    If jgDp <> 0 Then
                        JsDp(XsItemState.IC_VIPJG, "-", jgDp, oXsItem, Nothing, True, Nothing, "CHANGE", False)
                    End If
                End If
            End If
        End If
        If Xs_IC_Card.VipGm.vipIf_Dc = True Then
            ' getZkL receives the sale total jsHjje and returns a discount amount. Only a positive
            ' amount is applied, to this line, as IC_DPBFBZK.
            allZkJe = Xs_IC_Card.getZkL(jsHjje)

            If allZkJe > 0 Then
                '这个部分是会员的总体折扣,不应该影响积分和商品的极品打折活动.
                JsDp(XsItemState.IC_DPBFBZK, "-", allZkJe, oXsItem, Nothing, True, Nothing, "CHANGE", False)
            End If
        End If 'End if vipIf_dc


    End Sub

    Public Function IC_Card_JZ_OK() As Boolean
        ' Returns True when there is no card, meaning nothing needs writing back.
        If Xs_IC_Card Is Nothing Then Return True
        ' Once the card has been written for this sale, further calls return True without opening
        ' the reader again, and XfJe keeps the amount written.
        If Xs_IC_Card.is_XF_OK = True Then
            Return True
        End If
        ' XfJe is reset and then taken from the payment line that carries an IC_Card_Property. If
        ' several lines carry one, the last one's amount wins.
        Xs_IC_Card.XfJe = 0
        For Each oItemTmp As XsfkItemInfo In XsFkItems
            If oItemTmp.IC_Card_Property IsNot Nothing Then Xs_IC_Card.XfJe = oItemTmp.Xsfk.fkje.value
        Next

        ' The pre-write points and balance, plus the points earned this sale (JfDs), are kept on
        ' XsUse for the receipt.
        XsUse.VipJfQ = Xs_IC_Card.VipHy.Hy_data_TotalJf
        XsUse.VipNowJf = Xs_IC_Card.JfDs
        XsUse.VipSyjeQ = Xs_IC_Card.VipCash.Cash_data_Syje

        ' The dialog calls checkICCard_StateOk on the presented card, which can block a lost card
        ' or show a birthday greeting.
        Dim frmScan As New ICCard_APP.frmScanICCard(AddressOf checkICCard_StateOk)
        Try
            frmScan._CancKey = XsUse._CancKey
            ' The ICCardType setting text is parsed into E_ICType. A value that matches no member
            ' throws, which is caught below and returns False.
            frmScan.ICType = System.Enum.Parse(GetType(ICCard_APP.E_ICType), XsUse.Para.ICCardType.Value)
            frmScan.IC_Work_Type = ICCard_APP.frmScanICCard.E_ICWorkType.ChangeJF
            '设置卡属性实例。。。。
            frmScan.ICMaker.TempIC_Property = Xs_IC_Card
            frmScan.sPassword = XsUse.Para.ICCardPassword.Value
            ' The port setting is uppercased and "COM" is stripped before Val, so "com3" becomes
            ' 3.
            frmScan.nPort = Val(Replace(UCase(XsUse.Para.ICCardPort.Value), "COM", ""))
            frmScan.CompanyID = XsUse.Para.ICCardQyId.Value

            frmScan.ShowDialog() 'Label.Text = "请把卡放到感应区"
            ' Cancel or any other result returns False, leaving the card unmarked so a later call
            ' tries again.
            If frmScan.DialogResult <> System.Windows.Forms.DialogResult.OK Then
                Return False
            Else
                ' After a successful write, the sale is marked as written and the post-write
                ' points and balance are copied to XsUse.
                Xs_IC_Card.is_XF_OK = True
                XsUse.VipAllJf = Xs_IC_Card.VipHy.Hy_data_TotalJf
                XsUse.VipSyje = Xs_IC_Card.VipCash.Cash_data_Syje
                Return True
            End If
        Catch ex As Exception
            Tools.ShowErr(ex, "")
            Return False
        Finally
            ' The dialog is disposed on every path, including errors.
            If frmScan IsNot Nothing Then frmScan.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Builds one insert per enabled card feature (points, discount, stored-value payment) and adds
    ''' each as a row whose first column is the SQL text. Nothing is executed here. All rows share
    ''' one onlyid and one time value.
    ''' </summary>
    Public Sub saveICDataToMdb(ByVal dTableRun As DataTable)
        If Xs_IC_Card Is Nothing Then Exit Sub
        Dim onlyid As String = System.Guid.NewGuid.ToString
        Dim nowticks As String = Format(Date.Now, "HH:mm:ss")
        Dim sInsertTmp As String = ""
        Dim sInsert As String = ""
        sInsertTmp = "insert  into XsVipSub_u([mode],[tag],[ywgroupid],[vipid],[bz],[sc],[ny],[ctime],[lsh],[jqh],[sky],[viptype],[ywlistid],[je],[je1],[je2],[chgdate],[chgtime],[onlyid]) values "
        sInsertTmp += "('{mode}','{tag}','{ywgroupid}','{vipid}','{bz}','{sc}','{ny}','{ctime}','{lsh}','{jqh}','{sky}','{viptype}','{ywlistid}',{je},{je1},{je2},'{chgdate}','{chgtime}','{onlyid}')"

        ' Points row: ywlistid describes the rule as "N元 积M分", je holds the amount counted for
        ' points, je1 the points earned and je2 JfBs.
        If Xs_IC_Card.VipHy.Hy_info_ifJf = True Then
            sInsert = sInsertTmp
            replaceGmIC_InsertString(sInsert, nowticks, onlyid)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{viptype}", "积分")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ywlistid}", Xs_IC_Card.VipHy.Hy_Info_nJfSale.ToString & "元 积" & Xs_IC_Card.VipHy.Hy_Info_nJfDs.ToString & "分")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je}", Xs_IC_Card.JfXfJe.ToString)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je1}", Xs_IC_Card.JfDs.ToString)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je2}", Xs_IC_Card.JfBs.ToString)
            dTableRun.Rows.Add(New Object() {sInsert})
        End If
        ' Discount row: each enabled tier adds text like " 够100元 9折" (threshold and rate), je is
        ' TotalXfje and je1 is ZkJe.
        If Xs_IC_Card.VipGm.vipIf_Dc = True Then
            Dim sHyzk As String = ""
            If Xs_IC_Card.VipZk.Zk_info_IfD1 = True Then
                sHyzk &= " 够" & Xs_IC_Card.VipZk.ZK_Info_IfD1D.ToString & "元 " & Xs_IC_Card.VipZk.ZK_Info_IfD1V.ToString & "折"
            End If
            If Xs_IC_Card.VipZk.Zk_info_IfD2 = True Then
                sHyzk &= " 够" & Xs_IC_Card.VipZk.ZK_Info_IfD2D.ToString & "元 " & Xs_IC_Card.VipZk.ZK_Info_IfD2V.ToString & "折"
            End If
            If Xs_IC_Card.VipZk.Zk_info_IfD3 = True Then
                sHyzk &= " 够" & Xs_IC_Card.VipZk.ZK_Info_IfD3D.ToString & "元 " & Xs_IC_Card.VipZk.ZK_Info_IfD3V.ToString & "折"
            End If
            sInsert = sInsertTmp
            replaceGmIC_InsertString(sInsert, nowticks, onlyid)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{viptype}", "折扣")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ywlistid}", sHyzk)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je}", Xs_IC_Card.TotalXfje.ToString)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je1}", Xs_IC_Card.ZkJe.ToString)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je2}", "0")
            dTableRun.Rows.Add(New Object() {sInsert})
        End If
        ' Stored-value payment row: je is XfJe, which IC_Card_JZ_OK sets from the payment lines,
        ' so that call must come first for the amount to be filled.
        If Xs_IC_Card.VipGm.vipIf_Cash = True Then

            sInsert = sInsertTmp
            replaceGmIC_InsertString(sInsert, nowticks, onlyid)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{viptype}", "支付.IC")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ywlistid}", "储值卡")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je}", Xs_IC_Card.XfJe.ToString)
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je1}", "0")
            sInsert = IxdeTroTools.ReplaceExp(sInsert, "{je2}", "0")
            dTableRun.Rows.Add(New Object() {sInsert})
        End If
    End Sub
    Private Sub replaceGmIC_InsertString(ByRef sInsert As String, ByVal sTime As String, ByVal sOnlyid As String)
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ywgroupid}", "IC")
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{mode}", "JZ")
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{tag}", "C")
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{vipid}", Replace(Xs_IC_Card.vipInfo.vipId, "'", "''"))
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{bz}", "IC")
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{sc}", XsUse.Sc)
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ny}", XsUse.Ny)
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{ctime}", sTime)
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{lsh}", XsUse.Lsh)
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{jqh}", XsUse.Jqh)
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{sky}", XsUse.Sky)
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{onlyid}", sOnlyid)

        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{chgdate}", "CHGDATE")
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{chgtime}", "CHGTIME")
        sInsert = IxdeTroTools.ReplaceExp(sInsert, "{onlyid}", sOnlyid)
    End Sub

    Private Function checkICCard_StateOk(ByVal oIc As ICCard_APP.ICProperty) As String
        ' The result is "OK" unless the card is blocked. Its text is what the scan dialog
        ' receives.
        Dim sRetMsg As String = "OK"
        Dim dTable As DataTable = Nothing


        ' A missing Card table, a failed query or an unknown card id all return "OK", so cards
        ' absent from the database are accepted.
        If Acc.CheckTableExist("Card") = False Then Return sRetMsg
        dTable = Acc.GetDataTable("select * from card where id='" & Replace(oIc.vipInfo.vipId, "'", "''") & "'", "Table")
        If dTable Is Nothing Then Return sRetMsg
        If dTable.Rows.Count <= 0 Then Return sRetMsg
        ' The zf column must be exactly "Y", and any other value rejects the card as reported
        ' lost.
        If dTable.Rows(0)("zf").ToString <> "Y" Then Return "此卡已经挂失,不允许正常使用"
        Dim sNowDate As String = Format(Date.Now, "yyyy-MM-dd")
        ' Mid takes 5 characters from position 6 of yyyy-MM-dd, giving the MM-dd part, which is
        ' compared with the sr column as stored.
        Dim sNowTmp As String = Mid(sNowDate, 6, 5)
        Dim sFromDb As String = dTable.Rows(0)("sr").ToString
        If sNowTmp = sFromDb Then
            ' The birthday greeting is only a message, and the card is still accepted.
            RaiseEvent ShowVipFormFix("IC卡会员", "【祝您生日快乐 】", "", False)
        End If


        Return sRetMsg
    End Function

#End Region
#Region "打开钱箱"
    Private Sub WriteOpenBoxBatFile(ByVal sBatName As String, ByVal sCommand() As String)
        ' Any existing file is deleted first, so the append-mode writer below always starts an
        ' empty file. Lines are written in the system default ANSI encoding.
        If My.Computer.FileSystem.FileExists(sBatName) Then My.Computer.FileSystem.DeleteFile(sBatName)
        Dim oStream As System.IO.StreamWriter = Nothing
        Try
            oStream = New System.IO.StreamWriter(sBatName, True, System.Text.Encoding.Default)
            For Each sRowLine In sCommand
                oStream.WriteLine(sRowLine)
            Next
            oStream.Dispose()
            oStream = Nothing
        Catch ex As Exception
            ' Write errors are logged through WriteError and not rethrown, so the caller may run
            ' an incomplete batch.
            WriteError(ex, "")
        Finally
            If oStream IsNot Nothing Then
                oStream.Close()
                oStream.Dispose()
                oStream = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" normally and "NO" when a manual open (dOpenBy_O True) is refused because drawers
    ''' may only open at checkout.
    ''' </summary>
    Public Function OpenBox(Optional ByVal dOpenBy_O As Boolean = False) As String
        If XsUse.isTrue(XsUse.Para.Open.Value) = False Then Return ""
        ' When P_interNet_Pay is set and the InterNet_Pay_OpenBox setting is true, the drawer is
        ' not opened.
        If XsUse.P_interNet_Pay And XsUse.isTrue(XsUse.Para.InterNet_Pay_OpenBox.Value) Then Return ""
        If dOpenBy_O = True Then
            If XsUse.isTrue(XsUse.Para.MustJzOpenBox.Value) = True Then
                ShowFormFix("开钱箱", "系统设置为【只能结账时开钱箱】!!", "Show", False)
                Return "NO"
            End If
        End If

        If EscPrint Is Nothing Then Return ""
        Dim sPrintPort As String = ""
        Dim sPrintName As String = ""

        ' The order is: a configured drawer port is served by a batch file, otherwise a printer
        ' name is opened through OpenBoxByPrintName, otherwise an OpenBox row is sent through
        ' EscOpenBox.
        sPrintPort = EscPrint.PrintData.getOpenBoxPort
        If sPrintPort.Trim = "" Then
            sPrintName = EscPrint.PrintData.getPrintName
            If sPrintName.Trim = "" Then
                EscOpenBox.PrintData.PrintData(Esc_Print._RowAttach.OpenBox)
                Return ""
            End If

            EscOpenBox.PrintData.OpenBoxByPrintName(sPrintName)
            Return ""
        End If

        ' Both files are resolved against the application's base directory, not the current
        ' directory.
        Dim sOpenFile As String = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "OpenBox12.Bat"
        Dim sOpenFile_Open As String = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "Open.12"


        ' When Open.12 exists, the batch's Type command redirects that file's bytes to the drawer
        ' port. The batch runs once, its window hidden, and the call blocks until it exits.
        If My.Computer.FileSystem.FileExists(sOpenFile_Open) = True Then
            ' Where no batch file can run (Unix), the bytes go to the port as Type sends them.
            If Environment.OSVersion.Platform = PlatformID.Unix Then IO.File.WriteAllBytes(sPrintPort, IO.File.ReadAllBytes(sOpenFile_Open)) : Return ""
            WriteOpenBoxBatFile(sOpenFile, New String() {"Type  " & sOpenFile_Open & ">" & sPrintPort})
            Dim oProcess As New Process()
            Dim psi As New ProcessStartInfo()
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.FileName = sOpenFile
            oProcess.StartInfo = psi
            oProcess.Start()
            oProcess.WaitForExit()
        Else
            ' Without Open.12, the printer command is used even though a port is configured.
            EscOpenBox.PrintData.PrintData(Esc_Print._RowAttach.OpenBox)
        End If

        Return ""
    End Function

#End Region


    '检查数组中的数据是否有打印
    Public Function CheckAidSendHave_ForOne(ByVal nIndex As Integer, ByVal sSend As String) As Boolean
        ' "ALL" and "全部" match before the index is checked, so they return True even for an
        ' out-of-range index.
        If sSend = "ALL" Or sSend = "全部" Then Return True
        If nIndex < 0 Then Return False
        If XsItems.Count <= 0 Then Return False
        If nIndex >= XsItems.Count Then Return False
        ' Otherwise the line's flno2 must appear in the comma-separated sSend list.
        If StringHelper.InList(sSend, XsItems(nIndex).Sc0.flno2.value, ",") = True Then
            Return True
        End If
        Return False
    End Function


    Public Function MakeFRX_Data(ByVal oFrx As Esc_Print.FRX_Class, ByVal sSend As String) As Boolean
        ' Returns False only when there is no template or no data set; otherwise it returns True.
        If oFrx Is Nothing Then Return False
        If oFrx.dPrintData Is Nothing Then Return False
        Dim sTmpName As String = ""
        Dim sTmpUser As String = ""
        For Each oTable As DataTable In oFrx.dPrintData.Tables
            ' Table names are expected as "<kind>_<source>", such as "Table_XS". A name without
            ' "_" makes Split(...)(1) throw.
            sTmpName = oTable.TableName.Split("_")(0)
            sTmpUser = oTable.TableName.Split("_")(1)
            If UCase(sTmpName) = UCase("Table") Then
                Make_XsTable_ToFRX(oTable, sTmpUser, sSend)
            End If
            ' Both Para and FixPara tables are filled by Make_XsPara_ToFRX.
            If UCase(sTmpName) = UCase("Para") Then
                Make_XsPara_ToFRX(oTable, sTmpUser)
            End If
            If UCase(sTmpName) = UCase("FixPara") Then
                Make_XsPara_ToFRX(oTable, sTmpUser)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Clears the rows, then builds one row whose columns are filled from the same-named properties
    ''' of XsUse (source "xsuse") or XsUse.Para (source "Para").
    ''' </summary>
    Private Sub Make_FixPara_ToFRX(ByVal dtab As DataTable, ByVal sName As String)
        If dtab Is Nothing Then Exit Sub
        dtab.Rows.Clear() '先把数据行都清除掉。Columns没清

        Dim dRow As DataRow = dtab.NewRow
        Dim nFlag As Boolean = False
        For Each oColumnTmp As DataColumn In dtab.Columns
            nFlag = False
            If UCase(sName) = UCase("xsuse") Then
                addXsUse_PropertyInfo(XsUse, oColumnTmp.ColumnName, dRow)
                nFlag = True
            End If

            If UCase(sName) = UCase("Para") Then
                addPara_PropertyInfo(XsUse.Para, oColumnTmp.ColumnName, dRow)
                nFlag = True
            End If
        Next

        If nFlag = True Then dtab.Rows.Add(dRow)
        dtab.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Builds a single row for a parameter table, taking each column's value from the same-named
    ''' property of XsUse or XsUse.Para depending on sName. Columns are kept and only rows are
    ''' replaced.
    ''' </summary>
    Private Sub Make_XsPara_ToFRX(ByVal dtab As DataTable, ByVal sName As String)
        If dtab Is Nothing Then Exit Sub
        Dim dRow As DataRow = dtab.NewRow
        Dim nFlag As Boolean = False
        For Each oColumnTmp As DataColumn In dtab.Columns
            nFlag = False
            If UCase(sName) = UCase("xsuse") Then
                dtab.Rows.Clear() '先把数据行都清除掉。Columns没清
                addXsUse_PropertyInfo(XsUse, oColumnTmp.ColumnName, dRow)
                nFlag = True
            End If

            If UCase(sName) = UCase("Para") Then
                dtab.Rows.Clear() '先把数据行都清除掉。Columns没清
                addPara_PropertyInfo(XsUse.Para, oColumnTmp.ColumnName, dRow)
                nFlag = True
            End If
        Next

        If nFlag = True Then dtab.Rows.Add(dRow)
        dtab.AcceptChanges()
    End Sub

    Private Sub addPara_PropertyInfo(ByVal oObject As Object, ByVal sName As String, ByRef dNewRow As DataRow)

        ' The lookup is a case-insensitive public instance property. A column with no matching
        ' property is left unset.
        Dim oInfo As System.Reflection.PropertyInfo = oObject.GetType.GetProperty(sName, _
           System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or _
           System.Reflection.BindingFlags.Public)
        If oInfo Is Nothing Then Exit Sub

        ' The property must be a ParaItem. Its Value is written as text, and DBNull becomes "".
        Dim oPara As ParaInfoClass.ParaItem = oInfo.GetValue(oObject, Nothing)
        If IsDBNull(oPara.Value) = True Then
            dNewRow(sName) = ""
        Else
            dNewRow(sName) = oPara.Value.ToString
        End If

    End Sub
    Private Sub addXsUse_PropertyInfo(ByVal oObject As Object, ByVal sName As String, ByRef dNewRow As DataRow)

        Dim oInfo As System.Reflection.PropertyInfo
        Dim sType As String = ""
        Dim sName1 As String = ""

        '先处理金额?
        '还是显示日期.
        '同一个属性名字。

        oInfo = oObject.GetType.GetProperty(sName, _
            System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or _
            System.Reflection.BindingFlags.Public)
        If oInfo Is Nothing Then Exit Sub

        ' The property value is converted to String before being stored, so values of other types
        ' are turned into text.
        Dim sValue As String = oInfo.GetValue(oObject, Nothing)
        If IsDBNull(sValue) = True Then
            dNewRow(sName) = ""
        Else
            dNewRow(sName) = sValue
        End If

    End Sub

    Private Sub Make_XsTable_ToFRX(ByVal dtab As DataTable, ByVal sName As String, ByVal sSend As String)
        If dtab Is Nothing Then Exit Sub

        ' Rows are rebuilt from scratch on every call. Only the source named by sName (XS, XSFK or
        ' Card) is filled.
        dtab.Rows.Clear()
        Dim drow As DataRow
        Dim nRowId As Integer = 0
        If UCase(sName) = UCase("XS") Then
            nRowId = 0
            For Each xsitem In XsItems
                ' Sale lines are kept only when their flno2 appears in the comma-separated sSend
                ' list, or all of them when sSend is "ALL" or "全部", as the send check allows.
                If sSend <> "ALL" And sSend <> "全部" And StringHelper.InList(sSend, xsitem.Sc0.flno2.value, ",") = False Then Continue For
                nRowId += 1
                drow = dtab.NewRow
                xsitem.Xs.Convert(xsitem.Xs, drow)

                ' A {ROWID} column, if the template has one, gets a 1-based line number counting
                ' only the lines kept.
                If dtab.Columns.Contains("{ROWID}") = True Then
                    drow("{ROWID}") = nRowId.ToString
                End If

                dtab.Rows.Add(drow)
            Next
        End If

        ' Since a given sName matches only one branch, each table's numbering starts at 1.
        nRowId = 0
        If UCase(sName) = UCase("XSFK") Then
            For Each xsitem In XsFkItems
                nRowId += 1
                drow = dtab.NewRow
                xsitem.Xsfk.Convert(xsitem.Xsfk, drow)

                If dtab.Columns.Contains("{ROWID}") = True Then
                    drow("{ROWID}") = nRowId.ToString
                End If

                dtab.Rows.Add(drow)
            Next
        End If

        If UCase(sName) = UCase("Card") Then
            For Each oCard In SaleCardItems
                nRowId += 1
                drow = dtab.NewRow
                oCard.Card.Convert(oCard.Card, drow)

                If dtab.Columns.Contains("{ROWID}") = True Then
                    drow("{ROWID}") = nRowId.ToString
                End If

                dtab.Rows.Add(drow)
            Next
        End If
        dtab.AcceptChanges()


    End Sub
    '檢查數據是否有要打印[送厨打印]{明細總計 ,-1}
    Public Function CheckAidSendHave(ByVal sSend As String) As Boolean
        ' Returns True if sSend is "ALL" or "全部", or if any sale line's flno2 is in its
        ' comma-separated list.
        If sSend = "ALL" Or sSend = "全部" Then Return True
        For Each xsitem In XsItems
            If StringHelper.InList(sSend, xsitem.Sc0.flno2.value, ",") = True Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
