Imports System.IO
Imports Xunit

''' <summary>
''' Jobs of selling, discounts, totals, checkout, suspend/restore, serial seek and reports, run
''' through the example's till over a fresh folder (Cola 00000001 at 3.5, Chips 00000002 at 6).
''' </summary>
Public Class SaleJobTests
    Private ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly oSet As XsSetInfo
    Private ReadOnly oFix As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(sWork)
        oSet = Example.Program.MakeTill(sWork)
        oSet.XsUse.Para.WcfParaSetupFile = Path.Combine(sWork, "parasetup.Ini")
        oSet.GetPassword = Function(s) "pw"
        AddHandler oSet.ShowVipFormFix, Sub(a, b, c, d) oFix.Add(b)
    End Sub

    Private Function Sell(ByVal sCode As String, Optional ByVal nSl As Decimal = 1) As String
        oSet.XsUse.Xssl = nSl
        oSet.XsUse.Text = sCode
        Return oSet.AddSp()
    End Function

    Private Sub Key(ByVal sText As String, ByVal oJob As Action)
        oSet.XsUse.Text = sText
        oJob()
    End Sub

    Private Function Lines() As String
        Return String.Join(" ", oSet.XsItems.Select(Function(x) CDec(x.Xs.xssl.value).ToString("0.###") & "x" & CDec(x.Xs.xsje.value).ToString("0.##")))
    End Function

    Private Function Total() As Decimal
        Return oSet.Hjje(XsSetInfo.HjMode.XS)
    End Function

    Private Sub SetSp(ByVal sSet As String, ParamArray oPars() As Object)
        Sql.Run(Path.Combine(sWork, "Acc.db"), "update sc0 set " & sSet, oPars)
    End Sub

    ' Closing the day stores the new date and restarts the serial number for the next load.
    <Fact>
    Public Sub CloseDay_NextLoadHasTheDateAndSerialOne()
        oSet.XsUse.JzOk("2026-01-02")
        Dim oUse As New XsUseInfo With {.Para = oSet.XsUse.Para}
        oUse.LoadSale()
        oSet.XsUse.JzOk(Format(Date.Now, "yyyy-MM-dd"))
        Assert.Equal("2026-01-02", oUse.Ny)
        Assert.Equal(1.0, Val(oUse.Lsh))
    End Sub

    <Fact>
    Public Sub ClearMe_EmptiesLinesPaymentsAndDiscounts()
        Sell("00000001")
        Key("1", AddressOf oSet.XJJEZK)
        Key("1", Sub() oSet.JzFs("XJJZ", ""))
        Dim nSeen As Decimal = -1
        AddHandler oSet.EEndChange, Sub(s) nSeen = oSet.Hjje(XsSetInfo.HjMode.XS) + oSet.Hjje(XsSetInfo.HjMode.SK)
        oSet.ClearMe()
        Assert.Equal(0D, nSeen)
        Assert.Empty(oSet.XsItems)
        Assert.Empty(oSet.XsFkItems)
        Assert.Empty(oSet.XjZkItems)
        Assert.Equal(0, CInt(oSet.XsMode))
    End Sub

    ' By barcode and by item code; an unknown code or a banned item adds nothing.
    <Fact>
    Public Sub AddSp_SellsByBarcodeOrCode_RefusesUnknownAndBanned()
        Assert.Equal("OK", Sell("6900000000001"))
        Assert.Equal("OK", Sell("00000002", 2))
        Assert.Equal("1x3.5 2x12", Lines())
        Assert.Equal(15.5D, Total())
        Assert.NotEqual("OK", Sell("99999999"))
        SetSp("ifxs = @p0", "N")
        Assert.NotEqual("OK", Sell("00000001"))
        Assert.Equal(2, oSet.XsItems.Count)
    End Sub

    ' A bundle code sells its count of the item, with the bundle's price change.
    <Fact>
    Public Sub AddSp_BundleCodeSellsItsCountWithItsPriceChange()
        oSet.Acc.RunSqlIud("insert into tmz(bz, spno, dysl, yhje) values ('PACK6', '00000002', 6, -3)")
        Assert.Equal("OK", Sell("PACK6", 2))
        Assert.Equal("12x66", Lines())
    End Sub

    ' The sale-price checks against cost.
    <Fact>
    Public Sub AddSp_PriceBelowCostIsRefusedWhenSet()
        SetSp("jhj = @p0 where spno = @p1", 4, "00000001")
        Assert.Equal("OK", Sell("00000001"))
        oSet.XsUse.Para.xyJhjSale.Value = "Y"
        Assert.NotEqual("OK", Sell("00000001"))
        Assert.Equal("OK", Sell("00000002"))
    End Sub

    ' A scale label carries the item code and the amount; the quantity follows from the price.
    <Fact>
    Public Sub AddSp_ScaleLabelGivesQuantityFromAmount()
        oSet.XsUse.Para.Tlen.Value = "13"
        oSet.XsUse.Para.Tsign.Value = "2"
        Assert.Equal("OK", Sell("2000001007005"))
        Assert.Equal("2x7", Lines())
    End Sub

    <Fact>
    Public Sub SetXssl_TakesTheTypedQuantity_BadInputGivesOne_StoreGroupRoundsUp()
        Key("2.5", AddressOf oSet.XsUse.SetXssl)
        Assert.Equal(2.5D, oSet.XsUse.Xssl)
        Key("abc", AddressOf oSet.XsUse.SetXssl)
        Assert.Equal(1D, oSet.XsUse.Xssl)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(oSet.XsUse.Para.WcfParaSetupFile, "销售数量控制", "数量必须设置为整数的门店组", "0001|0002")
        Key("2.5", AddressOf oSet.XsUse.SetXssl)
        Assert.Equal(3D, oSet.XsUse.Xssl)
    End Sub

    ' The first cancel undoes the line's last discount, the next removes the line.
    <Fact>
    Public Sub DeleteSp_UndoesTheLastStateThenRemovesTheLine()
        Sell("00000001")
        Sell("00000002")
        Key("1", Sub() oSet.DpJeZk())
        Assert.Equal(8.5D, Total())
        oSet.DeleteSp("CHANGE")
        Assert.Equal("1x3.5 1x6", Lines())
        oSet.DeleteSp("CHANGE")
        Assert.Equal("1x3.5", Lines())
        Assert.Equal(3.5D, Total())
    End Sub

    <Fact>
    Public Sub DeleteSp_WrongPasswordKeepsTheLine()
        oSet.XsUse.Para.Scancel.Value = "secret"
        Sell("00000001")
        oSet.DeleteSp("CHANGE")
        Assert.Equal("1x3.5", Lines())
        oSet.GetPassword = Function(s) "secret"
        oSet.DeleteSp("CHANGE")
        Assert.Empty(oSet.XsItems)
    End Sub

    <Fact>
    Public Sub DeleteAllState_RemovesOnlyTheListedStates()
        Sell("00000002")
        Key("1", Sub() oSet.DpJeZk())
        Key("90", Sub() oSet.DpBfbZk(0))
        oSet.DeleteAllState(oSet.NowXs, "CHANGE", {XsItemState.DPBFBZK}, True)
        Assert.Equal("1x5", Lines())
        Assert.Equal(-1D, CDec(oSet.NowXs.Xs.zkje.value))
    End Sub

    <Fact>
    Public Sub SpTh_NegatesTheLineOnce()
        Sell("00000002", 2)
        oSet.SpTh()
        Assert.Equal("-2x-12", Lines())
        Assert.Equal("退货", oSet.NowXs.Xs.bz.value)
        oSet.SpTh()
        Assert.Equal("-2x-12", Lines())
    End Sub

    <Fact>
    Public Sub ZsSp_GivesTheLineFreeOnlyWhenTheItemAllowsIt()
        Sell("00000002")
        oSet.ZsSp()
        Assert.Equal("1x6", Lines())
        SetSp("ifzs = @p0", "Y")
        Sell("00000002")
        oSet.ZsSp()
        Assert.Equal("1x6 1x0", Lines())
        Assert.Equal(-6D, CDec(oSet.NowXs.Xs.zkje.value))
    End Sub

    ' Price override, wholesale price, fixed amount, sell by amount.
    <Fact>
    Public Sub PriceJobs_SetTheLineFromTheTypedValueOrWholesalePrice()
        SetSp("ifzdjg = @p0, ifzdje = @p0, pfj = @p1", "Y", 5)
        Sell("00000002", 2)
        Key("4", Sub() oSet.ZdJg())
        Assert.Equal("2x8", Lines())
        Sell("00000002", 2)
        oSet.ZdPfJg()
        Assert.Equal("2x8 2x10", Lines())
        Sell("00000002", 2)
        Key("7", AddressOf oSet.DpZdJe)
        Assert.Equal("2x8 2x10 2x7", Lines())
        Sell("00000002")
        Key("18", AddressOf oSet.DpZdJeChgXssl)
        Assert.Equal("2x8 2x10 2x7 3x18", Lines())
    End Sub

    <Fact>
    Public Sub ZdJg_RefusedWhenTheItemForbidsIt()
        SetSp("ifzdjg = @p0", "N")
        Sell("00000002")
        Key("4", Sub() oSet.ZdJg())
        Assert.Equal("1x6", Lines())
    End Sub

    ' A package line (as a member package adds it) is swapped for another item at the price
    ' given, then back at the package's own price.
    <Fact>
    Public Sub PackageLine_SwapsToAnotherItemAtThePackagePrice()
        Dim oLy As New LyClass With {.spno = "00000001", .isHaveSon = "Y", .jg = 3, .defaultjg = 3}
        oLy.setVipItem(New VipTableInfo.Yw_ListsInfo)
        Assert.Equal("OK", oSet.AddSp("套餐", False, False, oLy, Nothing, True, True))
        Assert.Equal("1x3", Lines())
        oSet.NowXs.FireChangeSp(New List(Of String) From {"00000002", "4", "", ""})
        Assert.Equal("00000002 1x4", oSet.NowXs.Xs.spno.value & " " & Lines())
        oSet.NowXs.FireChangeSp(New List(Of String) From {"00000001", "", "", "DEFAULT"})
        Assert.Equal("00000001 1x3", oSet.NowXs.Xs.spno.value & " " & Lines())
    End Sub

    ' Line discounts, on one line or all.
    <Fact>
    Public Sub LineDiscounts_PercentAndAmount_OneOrAll()
        Sell("00000001")
        Sell("00000002")
        Key("90", Sub() oSet.DpBfbZk(0))
        Assert.Equal("1x3.5 1x5.4", Lines())
        Key("50", Sub() oSet.DpBfbZk(0, "ALL"))
        Assert.Equal("1x1.75 1x2.7", Lines())
        Key("0.5", Sub() oSet.DpJeZk("ALL"))
        Assert.Equal("1x1.25 1x2.2", Lines())
    End Sub

    ' Whole-order discounts and their removal.
    <Fact>
    Public Sub OrderDiscounts_PercentAmountRoundOff_RemoveLast()
        Sell("00000001", 1.1D)
        Sell("00000002")
        Assert.Equal(9.85D, Total())
        Key("1", AddressOf oSet.XJJEZK)
        Assert.Equal(8.85D, Total())
        ' A second amount replaces the first.
        Key("2", AddressOf oSet.XJJEZK)
        Assert.Equal(7.85D, Total())
        oSet.XjQl()
        Assert.Equal(7.8D, Total())
        oSet.RemoveXjZk()
        oSet.RemoveXjZk()
        Key("90", AddressOf oSet.XjBfbZk)
        Assert.Equal(8.86D, Total())
        ' A new rate replaces the old one and is worked out again.
        Key("80", AddressOf oSet.XjBfbZk)
        Key("50", AddressOf oSet.XjBfbZk)
        Assert.Equal(4.92D, Total())
        Key("100", AddressOf oSet.XJJEZK)
        Assert.Equal(1, oSet.XjZkItems.Count)
    End Sub

    ' A round-off after a percent discount rounds what that discount left, whether the
    ' percent was worked out after another discount or re-entered before the round-off.
    <Fact>
    Public Sub OrderDiscounts_RoundOffAfterAPercentCountsIt()
        Sell("00000002", 6)
        Key("5.05", AddressOf oSet.XJJEZK)
        Key("90", AddressOf oSet.XjBfbZk)
        oSet.XjQl()
        Assert.Equal(27.8D, Total())
        oSet.ClearMe()
        Sell("00000001", 3)
        Sell("00000002", 1.5D)
        Key("90", AddressOf oSet.XjBfbZk)
        oSet.XjQl()
        Key("85", AddressOf oSet.XjBfbZk)
        Assert.Equal(16.5D, Total())
        Assert.Equal(-0.07D, CDec(oSet.XjZkItems.Last.XjZk.zkje.value))
    End Sub

    ' A timed percent price, plain or once a count is reached, books the new price less the
    ' retail price.
    <Fact>
    Public Sub CstTime_PercentPriceBooksTheChange()
        oSet.cstTimeTab.Rows.Add("T1", "00000002", "", "2000-01-01", "2099-12-31", "", "", "00:00:00", "23:59:59", "SPNO", "", "", "", "", 0.8D, 0, "", "BFB")
        oSet.cstTimeTab.Rows.Add("T2", "00000001", "", "2000-01-01", "2099-12-31", "", "", "00:00:00", "23:59:59", "SPNO", "够数", "", "", "2", 0.8D, 0, "", "BFB")
        Sell("00000002", 2)
        Sell("00000001", 2)
        Assert.Equal("2x9.6 2x5.6", Lines())
    End Sub

    ' The server check applies only to the controlled modes outside exempt stores.
    <Fact>
    Public Sub ZkControl_ExemptStoreAndOtherModesPass()
        Sell("00000001")
        Dim sIni As String = oSet.XsUse.Para.WcfParaSetupFile
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sIni, "折扣控制", "是否启用折扣控制", "Y")
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sIni, "折扣控制", "受控折扣方式", "DPBFBZK")
        Assert.True(oSet.check_Zk_Can_Use("DPJEZK", "1", "", oSet.NowXs))
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sIni, "折扣控制", "不使用折扣控制的门店", "0001")
        Assert.True(oSet.check_Zk_Can_Use("DPBFBZK", "90", "", oSet.NowXs))
    End Sub

    ' Change, mode events, entering and leaving checkout.
    <Fact>
    Public Sub JzMore_TogglesCheckoutMode_ChangeIsPaidLessTotal()
        Dim oModes As New List(Of Integer)
        AddHandler oSet.XsModeChanged, Sub(o, s) oModes.Add(CInt(o))
        Sell("00000002")
        oSet.JZMore()
        oSet.JZMore()
        Assert.Equal({1, 0}, oModes)
        oSet.JZMore()
        Key("10", Sub() oSet.JzFs("XJJZ", ""))
        oSet.JZMore()
        Assert.Equal(1, CInt(oSet.XsMode))
        Assert.Equal(4D, oSet.Hjje(XsSetInfo.HjMode.ZQ))
    End Sub

    ' With Ifshow on, each change shows the new total on the customer display.
    <Fact>
    Public Sub EndChange_ShowsTheTotalOnTheCustomerDisplay()
        Dim sName As String = "Disp" & Guid.NewGuid().ToString("N"), sTemplate As String = Path.Combine(sWork, "disp.txt")
        File.WriteAllText(sTemplate, "[Hj]" & vbLf & "Hj {|0.00|@Xsje}")
        oSet.EscDisPlay = New Esc_Print.PrintClass With {.ReplFieldValue = AddressOf oSet.ReplFieldValue, .GetForNum = AddressOf oSet.GetForNum}
        oSet.EscDisPlay.LoadPrintAidFile(Esc_Print.PrintClass.E_device.Printer, sName, sTemplate, "", "", oSet.XsUse.Para)
        oSet.XsUse.Para.Ifshow.Value = "Y"
        Sell("00000002", 2)
        Dim sOut As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EscOut", sName & ".txt")
        For i As Integer = 1 To 40
            If File.Exists(sOut) Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.StartsWith("Hj 12.00", File.ReadAllText(sOut))
    End Sub

    <Fact>
    Public Sub Messages_ReachTheHostThroughEvents()
        Dim sShown As String = ""
        AddHandler oSet.XsUse.DisplayTextChanged, Sub(s, m) sShown = s
        oSet.XsUse.DisplayText = "hello"
        oSet.ShowFormFix("t", "fix", "Show", False)
        Assert.Equal("hello", sShown)
        Assert.Contains("fix", oFix)
    End Sub

    ' A checked-out sale is written and found again by its serial number.
    <Fact>
    Public Sub JzOk_WritesTheSale_SeekLshFindsIt()
        Dim oSeek As LshSeekClass = Nothing
        AddHandler oSet.LshSeekForm, Sub(o) oSeek = o
        Dim sLsh As String = oSet.XsUse.Lsh
        Sell("00000002", 2)
        Key("1", Sub() oSet.DpJeZk())
        Key("", Sub() oSet.JzFs("XJJZ", ""))
        oSet.JzOk()
        oSet.ClearMe()
        Key(CStr(Val(sLsh)), Sub() oSet.SeekLsh())
        Assert.Equal("00000002", oSeek.XsItems.Single.spno)
        Assert.Single(oSeek.XsItems.Single.CxShow)
        Assert.Contains("11", oSeek.XsFkshow.Single)
    End Sub

    ' With XlMode other than 0 nothing is written.
    <Fact>
    Public Sub WriteXs_OtherXlModeWritesNothing()
        oSet.XsUse.Para.XlMode.Value = "1"
        Sell("00000002")
        Assert.True(oSet.WriteXs())
        oSet.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
        Assert.Equal(0.0, Val(oSet.AccXs.RunOneOne("select count(*) from xs", "xs")))
    End Sub

    <Fact>
    Public Sub OpenBox_OnlyWhenSet_ManualRefusedWhenOnlyAtCheckout()
        ' The stand-in drawer hangs on the receipt printer.
        Dim sOut As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EscOut", "Receipt.txt")
        Assert.Equal("", oSet.OpenBox())
        Dim nOld As Long = If(File.Exists(sOut), New FileInfo(sOut).Length, 0)
        oSet.XsUse.Para.Open.Value = "Y"
        oSet.XsUse.Para.MustJzOpenBox.Value = "Y"
        Assert.Equal("NO", oSet.OpenBox(True))
        Assert.Equal("", oSet.OpenBox())
        Assert.True(New FileInfo(sOut).Length > nOld)
    End Sub

    ' With a drawer port named and Open.12 beside the program, its bytes go to the port.
    <Fact>
    Public Sub OpenBox_SendsOpen12ToTheDrawerPort()
        Dim sPort As String = Path.Combine(sWork, "port"), sTemplate As String = Path.Combine(sWork, "box.txt")
        Dim sOpen12 As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "Open.12"
        File.WriteAllText(sTemplate, "[Setup]" & vbLf & "OpenBoxPort=" & sPort)
        File.WriteAllBytes(sOpen12, New Byte() {27, 112, 0})
        oSet.EscPrint = New Esc_Print.PrintClass
        oSet.EscPrint.LoadPrintAidFile(Esc_Print.PrintClass.E_device.Printer, "Box", sTemplate, "", "", oSet.XsUse.Para)
        oSet.XsUse.Para.Open.Value = "Y"
        oSet.OpenBox()
        File.Delete(sOpen12)
        Assert.Equal(New Byte() {27, 112, 0}, File.ReadAllBytes(sPort))
    End Sub

    ' A suspended sale comes back with its lines, discounts and payments.
    <Fact>
    Public Sub SaveToFile_LoadFromFile_RestoresTheSale()
        Sell("00000001")
        Sell("00000002", 2)
        Key("1", Sub() oSet.DpJeZk())
        Key("90", AddressOf oSet.XjBfbZk)
        Key("5", Sub() oSet.JzFs("XJJZ", ""))
        Dim nTotal As Decimal = Total()
        Dim sFile As String = Path.Combine(sWork, "hold", "sale.Ini")
        Assert.True(oSet.SaveToFile(sFile))
        oSet.ClearMe()
        oSet.LoadFromFile(sFile, "LOAD")
        Assert.Equal("1x3.5 2x11", Lines())
        Assert.Equal(nTotal, Total())
        Assert.Equal(5D, oSet.Hjje(XsSetInfo.HjMode.SK))
        ' Resumed under another serial number, every row is written under the new one.
        oSet.XsUse.Lsh = "7"
        oSet.SyncHfSj()
        Key("100", Sub() oSet.JzFs("XJJZ", ""))
        oSet.JzOk()
        oSet.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
        Assert.Equal({"000007"}, oSet.AccXs.GetDataTable("select distinct lsh from xs", "xs").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Sub

    ' M1
    <Fact>
    Public Sub DoReports_PassesTheTypedIdOn()
        Dim sId As String = Nothing
        AddHandler oSet.E_DoReports, Sub(s) sId = s
        Key("R01", AddressOf oSet.DoReports)
        Assert.Equal("R01", sId)
    End Sub

    ' M2: the head office's top-ups of this store and kind, for the till (SKJ) or also its cashier (SKY).
    <Fact>
    Public Sub GetFilldataTable_SelectsByTillOrCashier()
        oSet.XsUse.Para.WcfSetupFile = Path.Combine(sWork, "WcfSetup.Ini")
        Assert.Empty(oSet.getFilldataTable("2026-01-02", "SKJ", "JE", "01", "001").Rows)
        Dim oServer As New DbFactory.DbFactory(sWork, "AccWcfData.db3")
        oServer.RunSqlIud("insert into bccard(No1, ny, xz, bcje, blr, czy, onlyid) values ('0001', '2026-01-02', 'JE', 50, '01', '001', 'a')," &
                          "('0001', '2026-01-02', 'JE', 20, '01', '002', 'b'), ('0002', '2026-01-02', 'JE', 9, '01', '001', 'c'), ('0001', '2026-01-02', 'JF', 9, '01', '001', 'd')")
        Assert.Equal(2, oSet.getFilldataTable("2026-01-02", "SKJ", "JE", "01", "001").Rows.Count)
        Assert.Equal(50.0, Val(oSet.getFilldataTable("2026-01-02", "SKY", "JE", "01", "001").Rows.Cast(Of DataRow).Single()("bcje")))
    End Sub
End Class
