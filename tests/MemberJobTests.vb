Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports MicrocodeShared.MicrocodeStrIoClass

''' <summary>
''' Member and IC card jobs, paying by card included: a till from the example's setup over a
''' fresh folder, its data server holding card C1 (Ann, group G, 50 on account, 100 points) and
''' its reader the card IC1 (M1, company Q, 30 stored, 10 points), which lies on the reader.
''' </summary>
Public Class MemberJobTests
    Implements IDisposable
    ''' <summary>
    ''' StandIn.Ini sits in the test binaries and is shared by all tests, so Dispose puts its ICCard
    ''' entries back.
    ''' </summary>
    Private ReadOnly sStandIn As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandIn.Ini")
    Private ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly sCards As String = Path.Combine(sWork, "ICCards.Ini")
    Private ReadOnly oSet As XsSetInfo
    Private ReadOnly oSrv As DbFactory.DbFactory
    ''' <summary>
    ''' This timer drives Answer, checking every 30 ms for a newly opened dialog.
    ''' </summary>
    Private ReadOnly oTimer As New Timer With {.Interval = 30}

    Public Sub New()
        Directory.CreateDirectory(sWork)
        oSet = Example.Program.MakeTill(sWork)
        ' No password prompt is set by default; tests that need one set GetPassword themselves.
        oSet.GetPassword = Nothing
        With oSet.XsUse.Para
            .WcfSetupFile = Path.Combine(sWork, "WcfSetup.Ini")
            .ICCardType.Value = "M1"
            .ICCardQyId.Value = "Q"
        End With
        ' The data server is made from the setup file and let go at once; oSrv then reads its
        ' database straight from sWork.
        Call New GetWcfDataSet.AccWcfData(oSet.XsUse.Para.WcfSetupFile).Dispose()
        oSrv = New DbFactory.DbFactory(sWork, "AccWcfData.db3")
        ' Card C1 belongs to group G. Each group's yw_lists rows, added per test, decide what the
        ' card does.
        oSrv.RunSqlIud("insert into card(id, mc, pid, syje, jf) values('C1', 'Ann', 'G', 50, 100); insert into yw_group values('G', 'Gold')")
        GetS.WIni(sStandIn, "ICCard", "CardFile", sCards)
        GetS.WIni(sStandIn, "ICCard", "OnReader", "IC1")
        ' Each "name=value" pair becomes a key of section IC1 in the card file.
        For Each s As String In {"type=M1", "qyid=Q", "mc=Bob", "gm=CH", "syje=30", "jf=10", "jfsale=1", "jfds=1", "hyj=Y"}
            GetS.WIni(sCards, "IC1", s.Split("="c)(0), s.Split("="c)(1))
        Next
    End Sub

    ''' <summary>The reader is left as other tests expect it: its own card file, no card on it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        oTimer.Dispose()
        ' The reader goes back to its own card file with no card on it and no new card.
        For Each s As String In {"CardFile=ICCards.Ini", "OnReader=", "NewCard="}
            GetS.WIni(sStandIn, "ICCard", s.Split("="c)(0), s.Split("="c)(1))
        Next
    End Sub

    Private Function Card(ByVal sCol As String) As Decimal
        ' Val makes an empty result read as 0.
        Return CDec(Val(oSrv.RunOneOne("select " & sCol & " from card where id = 'C1'", "card")))
    End Function

    Private Sub Sell(ByVal sCode As String)
        oSet.XsUse.Xssl = 1
        oSet.XsUse.Text = sCode
        oSet.AddSp()
    End Sub

    <Fact>
    Public Sub PayingCardSettlesTheSale_ServerTakesTheBalanceOnlyWithThePassword()
        ' A '支付.储值' entry makes C1 a paying card for group G, and its password is set to 7.
        oSrv.RunSqlIud("insert into yw_lists(pid, id, type) values('G', 'S', '支付.储值'); update card set kl = '7'")
        Sell("00000001")
        ' The wrong password still adds the VIP payment line, but the server balance is untouched.
        oSet.GetPassword = Function(s) "8"
        oSet.ScanVip("XS", "C1") ' a paying card settles the sale at once
        Assert.Equal("VIP", Assert.Single(oSet.XsFkItems).Xsfk.fkid.value)
        Assert.Equal(50D, Card("syje"))
        oSet.GetPassword = Function(s) "7"
        ' With the right password, checkout takes the sale from the balance: 50 - 3.5 = 46.5.
        oSet.JzOk()
        Assert.Equal(46.5D, Card("syje"))
    End Sub

    <Fact>
    Public Sub Package_LinesAtItsPrice_OneUseTakenAtCheckout()
        ' Package T1 prices item 00000002 at 4, and the card holds 3 uses.
        oSrv.RunSqlIud("insert into yw_lists(pid, id, type, valuemain) values('G', 'T', '套餐.午餐', 'T1'); update card set sycs = 3;" &
                       "insert into vip_spgroupmx(parentid, id, spno, jg) values('T1', 'R1', '00000002', 4)")
        ' Scanning the card alone puts the package's line in the sale at its price.
        oSet.ScanVip("XS", "C1")
        Assert.Equal(4D, CDec(Assert.Single(oSet.XsItems).Xs.xsje.value))
        oSet.JZMore()
        oSet.ScanVip("JZ", "C1")
        oSet.JzOk()
        ' One use is taken at checkout: 3 becomes 2.
        Assert.Equal(2D, Card("sycs"))
    End Sub

    <Fact>
    Public Sub PointsPostedAtCheckout()
        oSrv.RunSqlIud("insert into yw_lists(pid, id, type, valuefield, valuemain) values('G', 'J', '积分.消费', 1, '2')")
        Sell("00000002")
        oSet.ScanVip("XS", "C1")
        Dim nJe, nJf As Decimal
        Assert.False(oSet.isVipJf(nJe, nJf)) ' VipUseJFTs is off by default
        GetS.WIni(Path.Combine(sWork, "Para.Ini"), "Para", "VipUseJFTs", "True")
        ' Loading a new till reads Para.Ini the same way the example does.
        oSet.XsUse.Para.VipUseJFTs = Example.Program.MakeTill(sWork).XsUse.Para.VipUseJFTs ' as the example loads it
        Assert.True(oSet.isVipJf(nJe, nJf))
        Assert.Equal({1D, 2D}, {nJe, nJf})
        oSet.GetVipJf()
        Example.Program.Checkout(oSet, sWork)
        ' One 00000002 at 6.00, earning 2 points per 1, gives 12 points: 100 + 12 = 112.
        Assert.Equal(112D, Card("jf"))
    End Sub

    <Fact>
    Public Sub Ticket_MemberPrice_UsedUpAtCheckout()
        ' Ticket 123 belongs to group G and gives member prices; every item's member price is 3.
        oSrv.RunSqlIud("insert into vip_pq_lists(id, pid) values('123', 'G'); insert into yw_lists(pid, id, type) values('G', 'P', '价格.会员价')")
        oSet.Acc.RunSqlIud("update sc0 set hyj = 3")
        Sell("00000001")
        oSet.ScanVip("XS", "Q123")
        Assert.Equal(3D, CDec(oSet.XsItems(0).Xs.xsje.value))
        Example.Program.Checkout(oSet, sWork)
        ' After checkout the ticket's zt is 'N'.
        Assert.Equal("N", oSrv.RunOneOne("select zt from vip_pq_lists", "t"))
    End Sub

    <Fact>
    Public Sub AdvancedRules_ExceptionEarnsNothing_RuleDoubled()
        ' Rule A gives 3 points per unit on all items in store 0001, and L excludes 00000001. M
        ' excludes 00000002 only in stores S01 to S09, so it does not apply here. Group G doubles
        ' the result.
        oSrv.RunSqlIud("insert into yw_lists(pid, id, type) values('G', 'J', '积分.消费');" &
            "insert into vip_jf_use(pid, id, jf_type, jf_type_check, jfds, mdz_use) values('G', 'A', 'ALL', 'U', 3, '0001');" &
            "insert into vip_jf_lw(pid, id, jf_type, jf_type_check, bh_lists) values('G', 'L', 'SPNO', 'F', '00000001');" &
            "insert into vip_jf_lw(pid, id, jf_type, jf_type_check, bh_lists, mdz_use, mdz_lw) values('G', 'M', 'SPNO', 'F', '00000002', 'S01', 'S09');" &
            "insert into vip_jf_fb(pid, id, jffb) values('G', 'A', 2)")
        Sell("00000001")
        Sell("00000002")
        oSet.ScanVip("XS", "C1")
        ' Only 00000002 earns: 6 × 3 × 2 = 36.
        Assert.Equal({"1:36"}, oSet.GetVipJf().ToArray())
        Assert.Equal(36D, oSet.XsUse.VipNowJf)
    End Sub

    <Fact>
    Public Sub SeekVip_ShowsTheMember_SaleUntouched()
        oSrv.RunSqlIud("insert into yw_lists(pid, id, type) values('G', 'P', '价格.会员价')")
        Dim oSeen As XsCardItemInfo = Nothing
        ' The handler keeps the card the seek shows.
        AddHandler oSet.ShowSeekVip, Sub(a, b, o, s) oSeen = o
        oSet.SeekVip("C1")
        Assert.Equal("Ann", oSeen.Card.mc.value)
        ' Seeking shows the member without putting the sale in member mode.
        Assert.False(oSet.XsUse.VipMode)
    End Sub

    <Fact>
    Public Sub VipChangePassword()
        Assert.True(oSet.VipChangePassword("C1", "42"))
        Assert.Equal("42", oSrv.RunOneOne("select kl from card", "card"))
        ' An unknown card is refused.
        Assert.False(oSet.VipChangePassword("C9", "42"))
    End Sub

    <Fact>
    Public Sub Redeem_PointsOffTheCard()
        oSrv.RunSqlIud("insert into vip_jfdh values('G1', 'Gift', 30, 5)")
        Dim ds As DataSet = oSet.VipJfdh("C1")
        Dim dTab As DataTable = ds.Tables("JFDH")
        ' Two gifts at 30 points each use 60 points.
        dTab.Rows(0)("usesl") = 2 : dTab.Rows(0)("usejf") = 60
        Assert.Equal("OK", oSet.VipSubJfdh("C1", 100, 60, 40, dTab))
        ' 100 points less the 60 used leaves 40.
        Assert.Equal(40D, Card("jf"))
    End Sub

    <Fact>
    Public Sub ICCardSale_MemberPrice_DiscountFromItsTier()
        oSet.Acc.RunSqlIud("update sc0 set hyj = 3 where spno = '00000001'")
        GetS.WIni(sCards, "IC1", "gm", "CHD")
        GetS.WIni(sCards, "IC1", "zk", "5:9")
        Dim oShown As ICCard_APP.ICProperty = Nothing
        AddHandler oSet.XsUse.E_Show_ICCardInfo, Sub(o) oShown = o
        ' Reading card IC1 raises E_Show_ICCardInfo with what the card holds.
        oSet.ICCard_Sale()
        Assert.Equal("Bob", oShown.vipInfo.vipMc)
        Sell("00000001")
        Sell("00000002")
        ' 3 is below the tier of 5; with 9 sold the second line gets 9折.
        Assert.Equal({3D, 5.4D}, oSet.XsItems.Select(Function(o) CDec(o.Xs.xsje.value)).ToArray())
    End Sub

    <Fact>
    Public Sub ICPayment_WrittenOnTheCardAtCheckout()
        Sell("00000001") ' an item as the README puts it in (ifdel takes its default)
        oSet.JZMore()
        oSet.ICCard_Sale_Jz()
        Dim oFk As XsfkItemInfo = Assert.Single(oSet.XsFkItems)
        ' The whole 3.5 of the sale is paid from the card.
        Assert.Equal("IC卡支付 3.5", oFk.Xsfk.fkfs.value & " " & oFk.Xsfk.fkje.value)
        oSet.JsIC_JF(oSet.Xs_IC_Card)
        ' Written once; checkout's own call finds it written and keeps the amount paid.
        Assert.True(oSet.IC_Card_JZ_OK())
        oSet.JzOk()
        ' The stored value drops by 3.5 (30 to 26.5) and the points rise from 10 to 13.
        Assert.Equal("26.5", GetS.RIni(sCards, "IC1", "syje", ""))
        Assert.Equal("13", GetS.RIni(sCards, "IC1", "jf", ""))
        Dim oXs As New DbFactory.DbFactory(sWork, "XsNy.db")
        ' IC1 gets two rows in XsVipSub_u, one of them the payment of 3.5.
        Assert.Equal("2", oXs.RunOneOne("select count(*) from XsVipSub_u where vipid = 'IC1'", "t"))
        Assert.Equal("3.5", oXs.RunOneOne("select je from XsVipSub_u where viptype = '支付.IC'", "t"))
    End Sub

    <Fact>
    Public Sub WrongPasswordAndLostCardRefused_MemberRangeGoesToTheServer()
        ' A password that does not match gets the sale refused with this message.
        oSet.XsUse.Para.ICCardPassword.Value = "x"
        oSet.ICCard_Sale()
        Assert.Equal("此IC卡:密码错误", oSet.XsUse.DisplayText)
        oSet.XsUse.Para.ICCardPassword.Value = ""
        ' A local card row with zf 'GS' is refused as well.
        oSet.Acc.RunSqlIud("insert into card(id, zf) values('IC1', 'GS')")
        oSet.ICCard_Sale()
        Assert.Null(oSet.Xs_IC_Card)
        ' The card number 77770001 is on the server with member prices. The sale takes it there in
        ' member mode, so no IC card is set on the sale.
        oSrv.RunSqlIud("update card set id = '77770001'; insert into yw_lists(pid, id, type) values('G', 'P', '价格.会员价')")
        GetS.WIni(sCards, "77770001", "type", "M1")
        GetS.WIni(sCards, "77770001", "qyid", "Q")
        GetS.WIni(sStandIn, "ICCard", "OnReader", "77770001")
        oSet.ICCard_Sale()
        Assert.Null(oSet.Xs_IC_Card)
        Assert.True(oSet.XsUse.VipMode)
    End Sub

    <Fact>
    Public Sub SeekICVip()
        Dim oSeen As ICCard_APP.ICProperty = Nothing
        AddHandler oSet.ShowSeekICVip, Sub(a, b, o, s) oSeen = o
        oSet.SeekICVip()
        Assert.Equal(30D, oSeen.XFSyje)
    End Sub

    <Fact>
    Public Sub VipFill_ByCashOnceConfirmed()
        ' In the pay dialog "2" picks cash, and the next dialog is confirmed with Yes.
        Answer(Sub(f) Key(f, "2"c), Sub(f) f.DialogResult = DialogResult.Yes)
        ' The result gives the old balance, the amount added and the new balance: 50 + 20 = 70.
        Assert.StartsWith("OK:50,20,70,", oSet.VipFill("JE", "C1", "Ann", "", "20", "", "", "138"))
        Assert.Equal(70D, Card("syje"))
    End Sub

    <Fact>
    Public Sub RedeemDocument_PointsOffOnce()
        oSrv.RunSqlIud("insert into vip_jfdh_dj(id, vipid, spno, mc, jf) values('D1', 'C1', 'G1', 'Gift', 30)")
        Assert.Equal("OK", oSet.VipSubJfdh_Dj("D1"))
        ' The document's 30 points come off once: 100 - 30 = 70.
        Assert.Equal(70D, Card("jf"))
    End Sub

    <Fact>
    Public Sub ActivateKargo()
        oSrv.RunSqlIud("insert into kargo(id, ms) values('K123456789012345', 'Card {id} active')")
        ' The code is typed and confirmed, and each of the next two dialogs is closed.
        Answer(Sub(f)
                   DirectCast(f, frm_Get_Kargo_Id).text_DId.Text = "K123456789012345"
                   DirectCast(f, frm_Get_Kargo_Id).OK_Button.PerformClick()
               End Sub, Sub(f) f.Close(), Sub(f) f.Close())
        oSet.active_KarGo()
        Assert.Equal("Y", oSrv.RunOneOne("select zt from kargo", "kargo"))
    End Sub

    <Fact>
    Public Sub VipICFill_ServerThenCard()
        ' IC1 needs a server row before it can be filled.
        oSrv.RunSqlIud("insert into card(id, mc) values('IC1', 'Bob')")
        Dim oIC As New ICCard_APP.ICProperty
        Assert.True(oSet.ScanIC_Card(oIC))
        ' The server goes from 0 to 20 and the card from 30 to 50.
        Assert.StartsWith("OK:0,20,20,", oSet.VipICFill("JE", oIC, "", "20"))
        Assert.Equal("50", GetS.RIni(sCards, "IC1", "syje", ""))
        ' VipICFillV2: the card first, then the top-up as a sale row.
        oIC = New ICCard_APP.ICProperty
        oSet.ScanIC_Card(oIC)
        ' V2 writes the card first (50 + 5 = 55), then records the top-up as a sale row with bz
        ' 'FILL'.
        Assert.Equal("OK:", oSet.VipICFillV2("JE", oIC, "", "5"))
        Assert.Equal("55", GetS.RIni(sCards, "IC1", "syje", ""))
        Assert.Equal("5", New DbFactory.DbFactory(sWork, "XsNy.db").RunOneOne("select xsje from xs where bz = 'FILL'", "xs"))
    End Sub

    <Fact>
    Public Sub ICRedeem_CardGivenBackWhenTheServerRefuses()
        oSrv.RunSqlIud("insert into card(id, mc, jf) values('IC1', 'Bob', 5); insert into vip_jfdh values('G1', 'Gift', 6, 5)")
        Dim oIC As ICCard_APP.ICProperty = Nothing
        Dim dTab As DataTable = oSet.VipJfdh_IC("", oIC).Tables("JFDH")
        dTab.Rows(0)("usesl") = 1 : dTab.Rows(0)("usejf") = 6
        ' The server holds only 5 points of the 6 asked for, so the card keeps its 10.
        Assert.StartsWith("会员积分不足", oSet.VipSubJfdh_IC(oIC, 10, 6, 4, dTab))
        Assert.Equal("10", GetS.RIni(sCards, "IC1", "jf", ""))
        oSrv.RunSqlIud("update card set jf = 10")
        ' With 10 on the server, both sides drop to 4.
        Assert.Equal("OK", oSet.VipSubJfdh_IC(oIC, 10, 6, 4, dTab))
        Assert.Equal("4", GetS.RIni(sCards, "IC1", "jf", ""))
        Assert.Equal(4D, CDec(Val(oSrv.RunOneOne("select jf from card where id = 'IC1'", "card"))))
        ' The server cannot be reached once the card has given its points: they go back on the card.
        Directory.CreateDirectory(Path.Combine(sWork, "down"))
        ' The setup now points the data file at an empty folder, so the server cannot answer, and
        ' Answer closes the error dialog.
        File.WriteAllText(Path.Combine(sWork, "Down.Ini"), "[AccWcfData]" & vbLf & "DataFile=down")
        oSet.XsUse.Para.WcfSetupFile = Path.Combine(sWork, "Down.Ini")
        dTab.Rows(0)("usejf") = 1
        Answer(Sub(f) f.Close())
        Assert.NotEqual("OK", oSet.VipSubJfdh_IC(oIC, 4, 1, 3, dTab))
        Assert.Equal("4", GetS.RIni(sCards, "IC1", "jf", ""))
    End Sub

    <Fact>
    Public Sub UpgradeOtherCompanysM1()
        ' IC1 now belongs to company Z, which is not the till's company Q.
        GetS.WIni(sCards, "IC1", "qyid", "Z")
        oSet.OtherM1_Update()
        ' The card is moved to company Q and marked U, and its 30 stored is recorded as an 'UP'
        ' row.
        Assert.Equal("Q U", GetS.RIni(sCards, "IC1", "qyid", "") & " " & GetS.RIni(sCards, "IC1", "up", ""))
        Dim oXs As New DbFactory.DbFactory(sWork, "XsNy.db")
        Assert.Equal("30", oXs.RunOneOne("select je from XsVipSub_u where mode = 'UP'", "t"))
        ' An old SLE4442 card moves onto the new card IC2.
        GetS.WIni(sCards, "IC1", "type", "SLE4442")
        GetS.WIni(sStandIn, "ICCard", "NewCard", "IC2")
        oSet.Old4442_Update()
        ' The old card is marked X, and the new card IC2 becomes M1 with the 30 carried over.
        Assert.Equal("X M1 30", GetS.RIni(sCards, "IC1", "up", "") & " " & GetS.RIni(sCards, "IC2", "type", "") & " " & GetS.RIni(sCards, "IC2", "syje", ""))
        Assert.Equal("2", oXs.RunOneOne("select count(*) from XsVipSub_u where mode = 'UP'", "t"))
    End Sub

    ''' <summary>Answers the modal dialogs the job opens next, one action each, in order.</summary>
    Private Sub Answer(ParamArray aDo() As Action(Of Form))
        ' n counts the actions done, and oLast keeps one dialog from being answered twice. Each
        ' call adds its own Tick handler.
        Dim n As Integer = 0, oLast As Form = Nothing
        AddHandler oTimer.Tick, Sub()
                               ' The last visible form in OpenForms is taken as the dialog just
                               ' opened.
                               Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible)
                               If f Is Nothing OrElse f Is oLast Then Return
                               oLast = f
                               aDo(n)(f)
                               n += 1
                               ' The timer stops once every action has been used.
                               If n = aDo.Length Then oTimer.Stop()
                           End Sub
        oTimer.Start()
    End Sub

    Private Shared Sub Key(ByVal f As Form, ByVal c As Char)
        ' The key goes to the form itself and not to any control on it.
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {New KeyPressEventArgs(c)})
    End Sub
End Class
