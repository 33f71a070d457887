Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports IxdeTro
Imports MicrocodeShared.MicrocodeStrIoClass
Imports Xunit

''' <summary>
''' Answers the dialogs a payment opens, one answer each, as the cashier and the scanner do:
''' a code typed plus Enter (scan dialogs), a digit key (frm_Select3Pay); messages (and message
''' boxes, so that none blocks a run) are closed and their text kept in Notes.
''' </summary>
Friend Class Cashier
    Implements IDisposable
    Private WithEvents oTimer As New Timer With {.Interval = 20}
    Private ReadOnly oAnswers As Queue(Of String)
    Private ReadOnly oSeen As New HashSet(Of Form)
    Public ReadOnly Notes As New List(Of String)

    Sub New(ParamArray sAnswers() As String)
        oAnswers = New Queue(Of String)(sAnswers)
        oTimer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs) Handles oTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible OrElse oSeen.Contains(f) OrElse TypeOf f Is PayStandIn.frm_Busy Then Continue For
            oSeen.Add(f)
            If TypeOf f Is PayStandIn.frm_Note OrElse f.GetType.Name = "MessageBoxForm" Then
                Notes.Add(If(f.Controls.OfType(Of Label).FirstOrDefault()?.Text, f.Text))
                f.Close()
            ElseIf TypeOf f Is frm_Get_VOU_Id Then
                CType(f, frm_Get_VOU_Id).text_DId.Text = oAnswers.Dequeue()
                CType(f, frm_Get_VOU_Id).OK_Button.PerformClick()
            ElseIf TypeOf f Is frm_Select3Pay Then
                Key(f, f, New KeyEventArgs(Keys.D0 + CInt(oAnswers.Dequeue())))
            Else
                Dim t As TextBox = If(TypeOf f Is frm_Get_3Pay_Id, CType(f, frm_Get_3Pay_Id).text_DId, f.Controls.OfType(Of TextBox).First)
                t.Text = oAnswers.Dequeue()
                If TypeOf f Is frm_Get_3Pay_Id Then Key(f, t, New KeyEventArgs(Keys.Enter)) Else f.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    Private Shared Sub Key(f As Form, c As Control, k As KeyEventArgs)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {k})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oTimer.Dispose()
    End Sub
End Class

''' <summary>Payments (F) and the cancel/refund jobs (G), through the example's till and the gateway stand-ins.</summary>
Public Class PayJobTests
    Private ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly oSet As XsSetInfo
    Private ReadOnly sIni As String
    Private ReadOnly oFix As New List(Of String)

    Sub New()
        Directory.CreateDirectory(sWork)
        oSet = Example.Program.MakeTill(sWork)
        sIni = Path.Combine(sWork, "parasetup.Ini")
        oSet.XsUse.Para.WcfParaSetupFile = sIni
        AddHandler oSet.ShowVipFormFix, Sub(sTitle, sShow, sMode, bClose) oFix.Add(sShow)
    End Sub

    ''' <summary>Store 0001's WeChat merchant, with its settings encrypted as the engine reads them.</summary>
    Private Sub WeiXinMerchant()
        GetS.WIni(sIni, "WeiXinPay", "WeiXinPay_1_md", "0001")
        GetS.WIni(sIni, "WeiXinPay", "WeiXinPay_AppId_1", Enc("wxapp", "Belsatra_WeiXinPay_P"))
        GetS.WIni(sIni, "WeiXinPay", "WeiXinPay_Key_1", Enc("key", "Belsatra_WeiXinPay_K"))
        GetS.WIni(sIni, "WeiXinPay", "WeiXinPay_MchId_1", Enc("1900", "Belsatra_WeiXinPay_Mch_id"))
    End Sub

    Private Sub AliAndQQMerchants()
        Settings("alipay|alipay_1_md=0001", "alipay|alipay_partner_1=" & Enc("2088", "Belsatra_AliPay_P"), "alipay|alipay_Key_1=" & Enc("k", "Belsatra_AliPay_K"),
                 "QQPay|QQPay_1_md=0001", "QQPay|QQPay_AppId_1=qq", "QQPay|QQPay_Key_1=" & Enc("k", "Belsatra_WeiXinPay_K"), "QQPay|QQPay_MchId_1=" & Enc("1300", "Belsatra_WeiXinPay_Mch_id"))
    End Sub

    Private Shared Function Enc(s As String, sKey As String) As String
        Dim k = Text.Encoding.UTF8.GetBytes(sKey), b = Text.Encoding.UTF8.GetBytes(s)
        Using a = Aes.Create(), h = SHA256.Create(), m = MD5.Create()
            a.Key = h.ComputeHash(k) : a.IV = m.ComputeHash(k)
            Return Convert.ToBase64String(a.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    Private Shared Function Code(sHead As String, nLen As Integer) As String
        Return sHead & PayStandIn.PayLedger.Digits(nLen - sHead.Length)
    End Function

    Private Shared Function Order(sGateway As String, sNo As String) As PayStandIn.PayOrder
        Dim o As PayStandIn.PayOrder = Nothing
        Assert.Null(New PayStandIn.PayLedger(sGateway).Seek(sNo, o))
        Return o
    End Function

    Private Sub Sell(sCode As String, Optional nQty As Decimal = 1)
        oSet.XsUse.Xssl = nQty
        oSet.XsUse.Text = sCode
        oSet.AddSp()
    End Sub

    Private Function Xsfk(sField As String, sWhere As String) As String
        oSet.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
        Return oSet.AccXs.RunOneOne("select " & sField & " from xsfk where " & sWhere, "xsfk")
    End Function

    <Fact>
    Public Sub F4F5_ScannedWeChatCode_PaysTheBalance_BooksTradeNo_ChecksOut()
        WeiXinMerchant()
        Sell("00000001", 2)
        Dim sCode As String = Code("13", 18)
        Using New Cashier(sCode)
            oSet.JzFs("3PAY", "")
        End Using
        Dim o As PayStandIn.PayOrder = Order("weixin", Xsfk("out_trade_no", "fkid = 'WXPAY'"))
        Assert.Equal(sCode, o.Code)
        Assert.Equal(7D, o.Je)
        Assert.Equal(o.Td, Xsfk("trade_no", "fkfs = '微信支付'"))
        Assert.Equal(7.0, Val(Xsfk("fkje", "fkid = 'WXPAY'")))
        Assert.Equal("1", oSet.AccXs.RunOneOne("select count(*) from xs, xsfk where xs.lsh = xsfk.lsh", "xs"))
        oSet.JzFs("XJJZ", "")
        Assert.Equal("使用【第三方支付】不能与其他支付一起使用!!", oFix.Single)
    End Sub

    ''' <summary>A WeChat order of nJe paid earlier at the gateway; its order number.</summary>
    Private Shared Function PaidWeiXin(nJe As Decimal) As String
        Dim o As New WeiXinPayClass.WeiXin_Order_Pay
        o.orderInfo.total_fee = CInt(nJe * 100)
        o.Make_out_trade_no(Code("T", 20))
        Assert.Equal("OK", o.PostWeiXin_Pay(Code("14", 18)))
        Return o.orderInfo.out_trade_no
    End Function

    <Fact>
    Public Sub G1_ReturnSale_3PayRefundsTheChosenWeChatOrder_AboveWhatWasPaidIsRefused()
        WeiXinMerchant()
        Dim sOd As String = PaidWeiXin(5)
        Sell("00000001")
        oSet.SpTh()
        Using New Cashier("2", sOd)
            oSet.JzFs("3PAY", "")
        End Using
        Assert.Equal(3.5D, Order("weixin", sOd).Refunded)
        Assert.Equal(-3.5, Val(Xsfk("fkje", "fkid = 'WXPAY' and out_trade_no = '" & sOd & "'")))

        oSet.ClearMe()
        Sell("00000002")
        oSet.SpTh()
        Using c As New Cashier("2", sOd)
            oSet.JzFs("3PAY", "")
            Assert.Contains("超过可退金额", c.Notes.Single)
        End Using
        Assert.Empty(oSet.XsFkItems)
        Assert.Equal(3.5D, Order("weixin", sOd).Refunded)
    End Sub

    <Fact>
    Public Sub F4_CodePrefixPicksTheProvider_FromDefaultsOrIniRanges_NonNumericScanIsReported()
        Dim oWant As New Dictionary(Of String, String) From {{"62355", "CMBPAY"}, {"63", "YLPAY"}, {"13", "WXPAY"},
            {"28", "ALIPAY"}, {"87", "WANJIKA"}, {"91", "QQPAY"}, {"51", "EPAY"}, {"42", "JDPAY"}, {"70", ""}}
        For Each p In oWant
            Assert.Equal(p.Value, oSet.check_More_Pay_Type(Code(p.Key, 18)))
        Next
        GetS.WIni(sIni, "WEIXINPAY", "bz_ok", "70-71")
        GetS.WIni(sIni, "QQPAY", "bz_substring_first", "3")
        Assert.Equal("WXPAY", oSet.check_More_Pay_Type(Code("70", 18)))
        Assert.Equal("QQPAY", oSet.check_More_Pay_Type("1095" & PayStandIn.PayLedger.Digits(14)))
        GetS.WIni(sIni, "新版银联支付", "启用全部银联支付", "Y")
        Assert.Equal("YLPAY_ALL", oSet.check_All_Yl())

        Sell("00000001")
        Using New Cashier("12A")
            oSet.JzFs("3PAY", "")
        End Using
        Assert.Equal("ERR:扫描的支付码不正确!!!->[12A]", oFix.Single)
        Assert.Empty(oSet.XsFkItems)
    End Sub

    <Fact>
    Public Sub F1F2_CashGivesChange_CustomTendersTakeTheirName_UnknownTenderIsRefused()
        oSet.XsUse.Para.User1.Value = "Shop card"
        Sell("00000002")
        oSet.XsUse.Text = "2"
        oSet.JzFs("USER1", "")
        oSet.JzFs("NOPAY", "")
        Assert.Equal("使用的支付方式没有设置", oFix.Single)
        oSet.XsUse.Text = "10"
        oSet.JzFs("XJJZ", "")
        oSet.JzOk()
        Assert.Equal(2.0, Val(Xsfk("fkje", "fkfs = 'Shop card'")))
        Assert.Equal(6.0, Val(Xsfk("zqje", "fkid = 'XJJZ'")))
        Assert.Equal(10.0, Val(Xsfk("fkje", "fkid = 'XJJZ'")))
    End Sub

    <Fact>
    Public Sub F6F7_AlipayAndQQCodes_PayThroughTheirOwnGateways()
        AliAndQQMerchants()
        For Each p In {({Code("28", 16), "ALIPAY", "alipay"}), ({Code("91", 18), "QQPAY", "qqpay"})}
            oSet.ClearMe()
            Sell("00000002")
            Using New Cashier(p(0))
                oSet.JzFs("3PAY", "")
            End Using
            Dim o As PayStandIn.PayOrder = Order(p(2), oSet.XsFkItems.Single.Xsfk.out_trade_no.value)
            Assert.Equal({p(0), "6", p(1)}, {o.Code, o.Je.ToString("0"), oSet.XsFkItems.Single.Xsfk.fkid.value})
            Assert.Equal(o.Od, Xsfk("out_trade_no", "fkid = '" & p(1) & "'"))
        Next
    End Sub

    <Fact>
    Public Sub G2_Canc3Pay_RevokesTheWeChatOrder_LogsAndPrintsIt_OnlyOnce()
        WeiXinMerchant()
        Dim sOd As String = PaidWeiXin(4)
        Using New Cashier("2", sOd)
            oSet.Canc_3Pay()
        End Using
        Assert.True(Order("weixin", sOd).Revoked)
        oSet.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.Local_M)
        Assert.Equal("WXPAY|OK:" & sOd, oSet.AccXs.RunOneOne("select canc_ms from xs_canc", "xs_canc"))
        Assert.Contains("已撤销->OK:" & sOd, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EscOut", "Receipt.txt")))
        Using New Cashier("2", sOd)
            oSet.Canc_3Pay()
        End Using
        Assert.Equal("订单已经撤销!不允许多次撤销!!", oFix.Single)
    End Sub

    <Fact>
    Public Sub G3G4_PaidButUnrecordedWeChatOrder_SettlesTheSale_UnlessUsedHereOrAtHeadOffice_OrOfAnotherAmount()
        WeiXinMerchant()
        oSet.XsUse.Para.WcfSetupFile = Path.Combine(sWork, "WcfSetup.Ini")
        Dim sOd As String = PaidWeiXin(3.5D), sOd2 As String = PaidWeiXin(3.5D)
        Xsfk("count(*)", "1") ' the sales database is made first by its own DbFactory, as on a till in use
        For Each sTry In {sOd, sOd, sOd2, PaidWeiXin(2)}
            If sTry = sOd2 Then
                Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(sWork, "AccWcfData.db3"))
                    c.Open()
                    Call New Mono.Data.Sqlite.SqliteCommand("insert into xsfk values ('" & oSet.XsUse.Ny & "', '" & sOd2 & "')", c).ExecuteNonQuery()
                End Using
            End If
            oSet.ClearMe()
            Sell("00000001")
            Using New Cashier("2", sTry)
                oSet.check_3Pay_Cods_Have()
            End Using
        Next
        Assert.Equal(sOd, Xsfk("out_trade_no", "fkid = 'WXPAY' and fkje = 3.5"))
        Assert.Equal({"输入的OD码,在[本地数据库]已经被使用!", "输入的OD码,在[公司服务器]已经被使用!", "支付的金额不一致"}, oFix)
    End Sub

    <Fact>
    Public Sub F3_UmsTerminal_ChargesWhatTheLineBooks_AfterCash_ChecksOut()
        oSet.XsUse.Para.Xyk_Interface.Value = "银联商务"
        Sell("00000002")
        oSet.XsUse.Text = "2"
        oSet.JzFs("XJJZ", "")
        Dim sCard As String = Code("6222", 16)
        Using New Cashier(sCard)
            oSet.JzFs("XYK", "")
        End Using
        Dim o As PayStandIn.PayOrder = Order("China_UMS", Xsfk("out_trade_no", "fkid = 'XYK'"))
        Assert.Equal(sCard, o.Code)
        Assert.Equal(4.0, Val(Xsfk("fkje", "fkfs = '银联商务'")))
        Assert.Equal(4D, o.Je)
    End Sub

    ''' <summary>Writes "section|key=value" settings.</summary>
    Private Sub Settings(ParamArray sLines() As String)
        For Each s In sLines
            GetS.WIni(sIni, s.Split("|"c)(0), s.Split("|"c)(1).Split("="c)(0), s.Substring(s.IndexOf("="c) + 1))
        Next
    End Sub

    <Fact>
    Public Sub F8F9F10F11_WanJiKaCmbTonLinkAndNewUnionPay_PayTheirCodesThroughTheirOwnLedgers()
        Settings("WanJiKA|WanJiKA_1_md=0001", "WanJiKA|WanJiKA_AppId_1=" & Enc("wj", "Belsatra_WeiXinPay_P"), "WanJiKA|WanJiKA_Key_1=" & Enc("k", "Belsatra_WeiXinPay_K"),
                 "cmbPay|cmb_md_1=0001", "cmbPay|cmb_mid_1=" & Enc("m", "CMB_AES_KEY_PLACEHOLDER"), "cmbPay|cmb_aid_1=" & Enc("a", "CMB_AES_KEY_PLACEHOLDER"), "cmbPay|cmb_PrivateKeyPem_1=" & Enc("p", "CMB_AES_KEY_PLACEHOLDER"),
                 "WeiXinPay|使用通联支付接口=Y", "通联支付|不使用通联支付的门店=都使用", "通联支付|TLpay_md_1=0001", "通联支付|TLpay_cusid_1=55", "通联支付|TLpay_AppId_1=00",
                 "通联支付|TLpay_Key_1=" & Enc("k", "TONLINK_AES_KEY_PLACEHOLDER"), "新版银联支付|YLPay_md_1=0001", "新版银联支付|YLPay_mchid_1=898", "新版银联支付|YLPay_Pos_0001=T01",
                 "新版银联支付|YLPay_AppId_1=" & Enc("a", "YLPAY_AES_KEY_PLACEHOLDER"), "新版银联支付|YLPay_AppKey_1=" & Enc("k", "YLPAY_AES_KEY_PLACEHOLDER"))
        For Each p In {({Code("87", 18), "WANJIKA", "WanJiKA_Class"}), ({Code("62355", 19), "CMBPAY", "CMB_Pay"}), ({Code("13", 18), "WXPAY", "TonLinkPay"}),
                       ({Code("28", 18), "YLPAY_ALL", "YLPay"})}
            If p(1) = "YLPAY_ALL" Then Settings("新版银联支付|启用全部银联支付=Y")
            oSet.ClearMe()
            Sell("00000002")
            Using New Cashier(p(0))
                oSet.JzFs("3PAY", "")
            End Using
            Dim o As PayStandIn.PayOrder = Order(p(2), Xsfk("out_trade_no", "fkid = '" & p(1) & "'"))
            Assert.Equal({p(0), "6"}, {o.Code, o.Je.ToString("0")})
        Next
        Assert.Empty(oFix)
    End Sub

    <Fact>
    Public Sub F14F15_FacePayCharges_ThenTheShandongDeviceRefundsThatOrderOnAReturn()
        With oSet.XsUse.Para
            .FacePay_use.Value = "Y" : .FacePay_Com.Value = "COM3" : .Facepay_BaudRate.Value = "9600" : .Facepay_timeout.Value = "60"
        End With
        Dim sFace As String = Code("F", 12)
        Sell("00000002")
        Using New Cashier(sFace)
            oSet.JzFs("YL_FACE", "")
        End Using
        Dim sOd As String = Xsfk("out_trade_no", "fkid = 'YL_FACE'")
        Assert.Equal({sFace, "6"}, {Order("YL_Face_Pay", sOd).Code, Order("YL_Face_Pay", sOd).Je.ToString("0")})

        oSet.ClearMe()
        Sell("00000001")
        oSet.SpTh()
        Using New Cashier(sOd)
            oSet.JzFs("SD_YL_PAY", "")
        End Using
        Assert.Equal(3.5D, Order("YL_Face_Pay", sOd).Refunded)
        Assert.Equal(-3.5, Val(Xsfk("fkje", "fkid = 'YLPAY'")))
    End Sub
    <Fact>
    Public Sub F22_DeleteTheChosenPaymentLine_ThenAll_ThenLeaveCheckoutMode()
        Sell("00000002")
        oSet.XsUse.Text = "2"
        oSet.JzFs("USER1", "")
        oSet.XsUse.Text = "1"
        oSet.JzFs("ZPJZ", "")
        oSet.NowXsfk = oSet.XsFkItems(0)
        oSet.DeleteXsfk("")
        Assert.Equal("ZPJZ", oSet.XsFkItems.Single.Xsfk.fkid.value)
        oSet.DeleteAllXsfk("")
        Assert.Equal(XsSetInfo.UiMode.JzMode, oSet.XsMode)
        oSet.DeleteXsfk("")
        Assert.Equal(XsSetInfo.UiMode.SaleMode, oSet.XsMode)
    End Sub
    <Fact>
    Public Sub F12F13_WeChatThroughWft_AndAnEpayCodeThroughMiYa()
        Settings("WeiXinPay|使用威富通支付接口=Y", "威富通|不使用威富通的门店=都使用", "威富通|Mch_id_Sc_0001=755", "EPAY|第三方接口类型=MIYA")
        For Each p In {({Code("13", 18), "WFT_Class", "WXPAY"}), ({Code("51", 18), "MiYa_Pay", "MIYA"})}
            oSet.ClearMe()
            Sell("00000002")
            Using New Cashier(p(0))
                oSet.JzFs("3PAY", "")
            End Using
            Dim o As PayStandIn.PayOrder = Order(p(1), oSet.XsFkItems.Single.Xsfk.out_trade_no.value)
            Assert.Equal({p(0), "6", p(2)}, {o.Code, o.Je.ToString("0"), oSet.XsFkItems.Single.Xsfk.fkid.value})
        Next
    End Sub
    ''' <summary>Runs sSql on the head office's database (the stand-in's, in the work folder).</summary>
    Private Function Server(sSql As String) As String
        oSet.XsUse.Para.WcfSetupFile = Path.Combine(sWork, "WcfSetup.Ini")
        Call New GetWcfDataSet.AccWcfData(oSet.XsUse.Para.WcfSetupFile).Dispose()
        Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(sWork, "AccWcfData.db3"))
            c.Open()
            Return CStr(New Mono.Data.Sqlite.SqliteCommand(sSql, c).ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub F16F17F19_ScannedRedPacketPaysPart_ClearingGivesItBack_CheckoutMarksItUsed()
        Server("insert into vou (id, vou_mode, je) values ('A1', '红包', 2); insert into vou_list (pid, id) values ('A1', 'V1')")
        For i = 1 To 3
            oSet.ClearMe()
            Sell("00000002")
            Using New Cashier("A1:V1")
                oSet.VOU_Get()
            End Using
            If i = 1 Then Assert.Equal({"V:A1:V1", "L"}, {oSet.XsFkItems.Single.Xsfk.fkid.value, Server("select zt from vou_list")})
            If i = 1 Then oSet.ClearMe() : Assert.Equal("Y", Server("select zt from vou_list"))
            If i = 2 Then oSet.JzFs("XJJZ", "") : oSet.JzOk()
        Next
        Assert.Equal({"此活动券已经使用:A1:V1"}, oFix)
        Assert.Equal(2.0, Val(Xsfk("fkje", "fkid = 'V:A1:V1'")))
    End Sub
    <Fact>
    Public Sub F18_FlashSaleVoucher_SellsItsItemAtTheSpecialPrice_AndPaysIt()
        Server("insert into vou (id, vou_mode) values ('F1', '抢购'); insert into vou_list (pid, id, spno, new_price, order_sl) values ('F1', 'V2', '00000002', 4, 1)")
        Using New Cashier("F1:V2")
            oSet.VOU_Get()
        End Using
        Assert.Equal(4D, oSet.XsItems.Single.Xs.xsje.value)
        oSet.JzFs("XJJZ", "")
        oSet.JzOk()
        Assert.Equal("U", Server("select zt from vou_list"))
        Assert.Equal(4.0, Val(Xsfk("fkje", "fkid = 'V:F1:V2'")))
    End Sub
    <Fact>
    Public Sub G1_ReturnSale_RefundsAnAlipayAndAQQOrder()
        AliAndQQMerchants()
        Dim sAli As String = Code("T", 20), sQQ As New QQPayClass.QQ_Order_Pay
        AliPayClass.Tools.MakeOrder(Nothing, Code("26", 16), "", 5, sAli, "", "", "", "")
        sQQ.orderInfo.total_fee = 500
        sQQ.orderInfo.out_trade_no = Code("Q", 20)
        Assert.Equal("OK", sQQ.PostQQ_Pay(Code("91", 18)))
        For Each p In {({"1", sAli, "alipay", "ALIPAY"}), ({"3", sQQ.orderInfo.out_trade_no, "qqpay", "QQPAY"})}
            oSet.ClearMe()
            Sell("00000001")
            oSet.SpTh()
            Using New Cashier(p(0), p(1))
                oSet.JzFs("3PAY", "")
            End Using
            Assert.Equal(3.5D, Order(p(2), p(1)).Refunded)
            Assert.Equal(-3.5, Val(Xsfk("fkje", "fkid = '" & p(3) & "'")))
        Next
    End Sub
End Class
