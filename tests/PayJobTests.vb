Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports IxdeTro
Imports MicrocodeShared.MicrocodeStrIoClass
Imports Xunit

''' <summary>
''' Answers the dialogs a payment opens, one answer each, as the cashier and the scanner do:
''' a code typed plus Enter or OK (scan and order dialogs), a digit key (frm_Select3Pay), C or T (the
''' UMS terminal's cancel/refund choice); messages (and message boxes, so that none blocks a run) are
''' closed and their text kept in Notes.
''' </summary>
Friend Class Cashier
    Implements IDisposable
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread through the message loop. It therefore keeps
    ''' firing every 20 ms while a payment dialog runs modally, and can fill that dialog in.
    ''' </summary>
    Private WithEvents oTimer As New Timer With {.Interval = 20}
    ''' <summary>
    ''' Answers are used in order, one per dialog; a dialog that finds the queue empty makes Dequeue
    ''' throw.
    ''' </summary>
    Private ReadOnly oAnswers As Queue(Of String)
    ''' <summary>
    ''' Forms already handled are skipped, since an answered or closing form may still be listed on
    ''' the next tick.
    ''' </summary>
    Private ReadOnly oSeen As New HashSet(Of Form)
    Public ReadOnly Notes As New List(Of String)

    Sub New(ParamArray sAnswers() As String)
        oAnswers = New Queue(Of String)(sAnswers)
        ' The timer starts in the constructor, so it is already running when the payment call
        ' inside the Using block opens its first dialog.
        oTimer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs) Handles oTimer.Tick
        ' A copy of OpenForms is walked, because closing a form changes the collection.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Hidden forms are checked again on later ticks, once they show. frm_Busy is never
            ' answered or marked seen.
            If Not f.Visible OrElse oSeen.Contains(f) OrElse TypeOf f Is PayStandIn.frm_Busy Then Continue For
            oSeen.Add(f)
            If TypeOf f Is PayStandIn.frm_Note OrElse f.GetType.Name = "MessageBoxForm" Then
                ' The first label's text is kept, or the form's caption when the form has no
                ' label.
                Notes.Add(If(f.Controls.OfType(Of Label).FirstOrDefault()?.Text, f.Text))
                f.Close()
            ElseIf TypeOf f Is frm_Get_VOU_Id Then
                CType(f, frm_Get_VOU_Id).text_DId.Text = oAnswers.Dequeue()
                CType(f, frm_Get_VOU_Id).OK_Button.PerformClick()
            ElseIf TypeOf f Is China_UMS.frm_Select_C_T Then
                Dim s As String = oAnswers.Dequeue()
                ' The answer picks the button whose Tag holds the same text, such as "T".
                f.Controls.OfType(Of Button).First(Function(b) CStr(b.Tag) = s).PerformClick()
            ElseIf TypeOf f Is frm_Select3Pay Then
                ' A digit answer becomes the matching top-row key: "2" gives Keys.D0 + 2, that is
                ' Keys.D2.
                Key(f, New KeyEventArgs(Keys.D0 + CInt(oAnswers.Dequeue())))
            Else
                Dim t As TextBox = If(TypeOf f Is frm_Get_3Pay_Id, CType(f, frm_Get_3Pay_Id).text_DId, f.Controls.OfType(Of TextBox).First)
                t.Text = oAnswers.Dequeue()
                ' frm_Get_3Pay_Id takes its code on Enter in the text box. Other dialogs are
                ' accepted by setting DialogResult to OK, which ends a modal form.
                If TypeOf f Is frm_Get_3Pay_Id Then Key(t, New KeyEventArgs(Keys.Enter)) Else f.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    ''' <summary>
    ''' OnKeyDown is protected, so it is called through reflection; this raises the control's
    ''' KeyDown handlers without a real key press.
    ''' </summary>
    Private Shared Sub Key(c As Control, k As KeyEventArgs)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {k})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the timer when the Using block ends keeps leftover answers away from later
        ' dialogs.
        oTimer.Dispose()
    End Sub
End Class

''' <summary>Payments and the cancel/refund jobs, through the example's till and the gateway stand-ins.</summary>
Public Class PayJobTests
    Private ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly oSet As XsSetInfo
    ''' <summary>
    ''' Every message the till shows through ShowVipFormFix, in order; tests check it with Single or
    ''' as a whole list.
    ''' </summary>
    Private ReadOnly oFix As New List(Of String)

    Sub New()
        Directory.CreateDirectory(sWork)
        oSet = Example.Program.MakeTill(sWork)
        oSet.XsUse.Para.WcfParaSetupFile = Path.Combine(sWork, "parasetup.Ini")
        ' The head-office database that Server queries is set up from this second ini file.
        oSet.XsUse.Para.WcfSetupFile = Path.Combine(sWork, "WcfSetup.Ini")
        AddHandler oSet.ShowVipFormFix, Sub(sTitle, sShow, sMode, bClose) oFix.Add(sShow)
    End Sub

    ''' <summary>Writes "section|key=value" settings; a value {text/key} is stored encrypted as the engine reads it.</summary>
    Private Sub Settings(ParamArray sLines() As String)
        ' Each line is "section|key=value". The key ends at the first "=" and the value is
        ' everything after it, so a value may itself hold "=".
        For Each s In sLines
            Dim sValue As String = s.Substring(s.IndexOf("="c) + 1)
            ' A value in braces such as {wx/K} is split at "/" into the text "wx" and the key "K"
            ' and stored as Enc of them.
            If sValue.StartsWith("{") Then sValue = Enc(sValue.Trim("{"c, "}"c).Split("/"c))
            GetS.WIni(oSet.XsUse.Para.WcfParaSetupFile, s.Split("|"c)(0), s.Split("|"c)(1).Split("="c)(0), sValue)
        Next
    End Sub

    Private Shared Function Enc(s() As String) As String
        Dim k = Text.Encoding.UTF8.GetBytes(s(1)), b = Text.Encoding.UTF8.GetBytes(s(0))
        Using a = Aes.Create(), h = SHA256.Create(), m = MD5.Create()
            ' The AES key is the SHA-256 hash of the key text (32 bytes, so AES-256) and the IV is
            ' its MD5 hash (16 bytes, one block). Aes.Create defaults to CBC with PKCS7 padding.
            a.Key = h.ComputeHash(k) : a.IV = m.ComputeHash(k)
            Return Convert.ToBase64String(a.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    ''' <summary>Store 0001's WeChat, Alipay and QQ merchants.</summary>
    Private Sub Merchants()
        ' Each provider's merchant 1 gets md 0001, and its ids and keys are stored encrypted
        ' through Settings.
        Settings("WeiXinPay|WeiXinPay_1_md=0001", "WeiXinPay|WeiXinPay_AppId_1={wx/Belsatra_WeiXinPay_P}", "WeiXinPay|WeiXinPay_Key_1={k/Belsatra_WeiXinPay_K}",
                 "WeiXinPay|WeiXinPay_MchId_1={19/Belsatra_WeiXinPay_Mch_id}", "alipay|alipay_1_md=0001", "alipay|alipay_partner_1={2088/Belsatra_AliPay_P}",
                 "alipay|alipay_Key_1={k/Belsatra_AliPay_K}", "QQPay|QQPay_1_md=0001", "QQPay|QQPay_AppId_1=qq", "QQPay|QQPay_Key_1={k/Belsatra_WeiXinPay_K}",
                 "QQPay|QQPay_MchId_1={13/Belsatra_WeiXinPay_Mch_id}")
    End Sub

    Private Shared Function Code(sHead As String, Optional nLen As Integer = 18) As String
        ' The head is padded with PayLedger.Digits to nLen characters: Code("13") is "13" plus 16
        ' digits, and Code("T", 20) is "T" plus 19.
        Return sHead & PayStandIn.PayLedger.Digits(nLen - sHead.Length)
    End Function

    Private Shared Function Order(sGateway As String, sNo As String) As PayStandIn.PayOrder
        Dim o As PayStandIn.PayOrder = Nothing
        ' Seek returns Nothing on success and fills o; asserting Nothing makes a missing order
        ' fail here.
        Assert.Null(New PayStandIn.PayLedger(sGateway).Seek(sNo, o))
        Return o
    End Function

    ''' <summary>A WeChat order of nJe paid earlier at the gateway; its order number.</summary>
    Private Shared Function PaidWeiXin(nJe As Decimal) As String
        Dim o As New WeiXinPayClass.WeiXin_Order_Pay
        ' total_fee is in cents: 5 gives 500.
        o.orderInfo.total_fee = CInt(nJe * 100)
        o.Make_out_trade_no(Code("T", 20))
        ' The payment uses an 18-character code starting with "14" and must answer "OK".
        Assert.Equal("OK", o.PostWeiXin_Pay(Code("14")))
        Return o.orderInfo.out_trade_no
    End Function

    ''' <summary>Clears the sale and sells one item, returned when bReturn.</summary>
    Private Sub Sell(sCode As String, Optional bReturn As Boolean = False)
        ' ClearMe runs first, so each call starts a new sale; SpTh turns that sale into a return.
        oSet.ClearMe()
        oSet.XsUse.Xssl = 1
        oSet.XsUse.Text = sCode
        oSet.AddSp()
        If bReturn Then oSet.SpTh()
    End Sub

    ''' <summary>Pays by sId (JzFs) with sText typed, the cashier giving sAnswers to its dialogs.</summary>
    Private Sub Pay(sId As String, sText As String, ParamArray sAnswers() As String)
        ' The typed text (an amount, or "" for none) is set before JzFs. The Cashier answers only
        ' the dialogs opened during this one call.
        oSet.XsUse.Text = sText
        Using New Cashier(sAnswers)
            oSet.JzFs(sId, "")
        End Using
    End Sub

    ''' <summary>sField of the sales database's xsfk where sWhere holds, its values oPars as @p0 … .</summary>
    Private Function Xsfk(sField As String, sWhere As String, ParamArray oPars() As Object) As String
        ' The sales database is switched to XsNy mode and checked for xsfk before Sql.Run reads
        ' it.
        oSet.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
        oSet.AccXs.CheckTableExist("xsfk")
        Return Sql.Run(oSet.AccXs.LocalFile, "select " & sField & " from xsfk where " & sWhere, oPars)
    End Function

    ''' <summary>Runs sSql on the head office's database (the stand-in's, in the work folder), its values oPars as @p0 … .</summary>
    Private Function Server(sSql As String, ParamArray oPars() As Object) As String
        ' An AccWcfData over WcfSetupFile is created and disposed before the query, which then
        ' runs on AccWcfData.db3 in the work folder.
        Call New GetWcfDataSet.AccWcfData(oSet.XsUse.Para.WcfSetupFile).Dispose()
        Return Sql.Run(Path.Combine(sWork, "AccWcfData.db3"), sSql, oPars)
    End Function

    <Fact>
    Public Sub ScannedWeChatCode_PaysTheBalance_BooksTradeNo_ChecksOut_NoOtherTenderBeside()
        Merchants()
        Sell("00000001")
        ' Cash of 1 leaves 2.50 of the 3.50 sale, and the scanned WeChat code then pays that 2.50
        ' in full.
        Pay("XJJZ", "1")
        Dim sCode As String = Code("13")
        Pay("3PAY", "", sCode)
        Dim o As PayStandIn.PayOrder = Order("weixin", Xsfk("out_trade_no", "fkid = @p0", "WXPAY"))
        ' The order must carry the scanned code and the 2.50, and its Td must be the trade_no that
        ' the payment row booked.
        Assert.Equal({sCode, "2.50", o.Td}, {o.Code, o.Je.ToString("0.00"), Xsfk("trade_no", "fkfs = @p0 and fkje = @p1", "微信支付", 2.5)})
        ' Two payment rows joined to the saved xs row show that the sale was checked out with both
        ' tenders.
        Assert.Equal("2", oSet.AccXs.RunOneOne("select count(*) from xs, xsfk where xs.lsh = xsfk.lsh", "xs"))
        Pay("XJJZ", "")
        ' A further tender after the third-party payment is refused with a message.
        Assert.Equal("使用【第三方支付】不能与其他支付一起使用!!", oFix.Single)
    End Sub

    <Fact>
    Public Sub CodePrefixPicksTheProvider_FromDefaultsOrIniRanges_NonNumericScanIsReported()
        ' Default prefixes: 62355 for CMB and two digits for the others. 70 belongs to no provider
        ' until it is configured.
        Dim oWant As New Dictionary(Of String, String) From {{"62355", "CMBPAY"}, {"63", "YLPAY"}, {"13", "WXPAY"},
            {"28", "ALIPAY"}, {"87", "WANJIKA"}, {"91", "QQPAY"}, {"51", "EPAY"}, {"42", "JDPAY"}, {"70", ""}}
        For Each p In oWant
            Assert.Equal(p.Value, oSet.check_More_Pay_Type(Code(p.Key)))
        Next
        ' After these settings a 70 code reads as WeChat and a 1095 code as QQ.
        Settings("WEIXINPAY|bz_ok=70-71", "QQPAY|bz_substring_first=3")
        Assert.Equal("WXPAY", oSet.check_More_Pay_Type(Code("70")))
        Assert.Equal("QQPAY", oSet.check_More_Pay_Type(Code("1095")))
        Settings("新版银联支付|启用全部银联支付=Y")
        Assert.Equal("YLPAY_ALL", oSet.check_All_Yl())
        Sell("00000001")
        ' A code containing a letter is reported with the code in brackets and books no payment.
        Pay("3PAY", "", "12A")
        Assert.Equal("ERR:扫描的支付码不正确!!!->[12A]", oFix.Single)
        Assert.Empty(oSet.XsFkItems)
    End Sub

    ''' <summary>Store 0001's merchants at every other gateway.</summary>
    Private Sub Gateways()
        Merchants()
        Settings("WanJiKA|WanJiKA_1_md=0001", "WanJiKA|WanJiKA_AppId_1={wj/Belsatra_WeiXinPay_P}", "WanJiKA|WanJiKA_Key_1={k/Belsatra_WeiXinPay_K}",
                 "cmbPay|cmb_md_1=0001", "cmbPay|cmb_mid_1={m/CMB_AES_KEY_PLACEHOLDER}", "cmbPay|cmb_aid_1={a/CMB_AES_KEY_PLACEHOLDER}",
                 "cmbPay|cmb_PrivateKeyPem_1={p/CMB_AES_KEY_PLACEHOLDER}", "EPAY|第三方接口类型=MIYA", "通联支付|不使用通联支付的门店=都使用",
                 "通联支付|TLpay_md_1=0001", "通联支付|TLpay_cusid_1=55", "通联支付|TLpay_AppId_1=00", "通联支付|TLpay_Key_1={k/TONLINK_AES_KEY_PLACEHOLDER}",
                 "威富通|不使用威富通的门店=都使用", "威富通|Mch_id_Sc_0001=755", "新版银联支付|YLPay_md_1=0001", "新版银联支付|YLPay_mchid_1=898",
                 "新版银联支付|YLPay_Pos_0001=T01", "新版银联支付|YLPay_AppId_1={a/YLPAY_AES_KEY_PLACEHOLDER}", "新版银联支付|YLPay_AppKey_1={k/YLPAY_AES_KEY_PLACEHOLDER}",
                 "alipay3|alipay3_md_1=0001", "alipay3|alipay3_Appid_1={a/<ALIPAY3_AES_KEY>}", "alipay3|alipay3_Sellerid_1={s/<ALIPAY3_AES_KEY>}",
                 "alipay3|alipay3_PrivateKeyPem_1={p/<ALIPAY3_AES_KEY>}", "alipay|alipay_SID_1={s/Belsatra_AliPay_SID}")
    End Sub

    <Fact>
    Public Sub EachProviderAndChannel_PaysItsScannedCode_AndRefundsItOnAReturnSale()
        Gateways()
        ' Each entry gives the code prefix, the expected fkid, the ledger that records the order,
        ' an extra setting, and the digit answered in frm_Select3Pay on the refund ("" when that
        ' dialog is not answered).
        For Each p In {({"28", "ALIPAY", "alipay", "", "1"}), ({"29", "ALIPAY", "alipay", "alipay|Ver=3.0", "1"}), ({"25", "ALIPAY", "alipay", "alipay|Ver=2.0", "1"}), ({"91", "QQPAY", "qqpay", "", "3"}), ({"87", "WANJIKA", "WanJiKA_Class", "", "9"}), ({"62355", "CMBPAY", "CMB_Pay", "", "6"}),
                       ({"51", "MIYA", "MiYa_Pay", "", "7"}), ({"13", "WXPAY", "TonLinkPay", "WeiXinPay|使用通联支付接口=Y", "2"}),
                       ({"28", "ALIPAY", "WFT_Class", "alipay|使用威富通支付接口=Y", "1"}), ({"28", "YLPAY_ALL", "YLPay", "新版银联支付|启用全部银联支付=Y", ""})}
            ' Settings are never removed, so entries run in this order: later codes take each
            ' route switched on before them, as the three "28" entries with different ledgers
            ' show.
            If p(3) <> "" Then Settings(p(3))
            ' Item 00000002 costs 6, so each order's amount is 6.
            Sell("00000002")
            Dim sCode As String = Code(p(0))
            Pay("3PAY", "", sCode)
            Dim f As seaPosTableInfo.xsfkInfo = oSet.XsFkItems.Single.Xsfk
            Dim o As PayStandIn.PayOrder = Order(p(2), f.out_trade_no.value)
            ' Exactly one payment row carries the order number.
            Assert.Equal({sCode, "6", p(1), "1"}, {o.Code, o.Je.ToString("0"), f.fkid.value, Xsfk("count(*)", "out_trade_no = @p0", f.out_trade_no.value)})
            Sell("00000001", True)
            ' The return of 00000001 refunds against the order just paid: the cashier answers the
            ' digit when there is one, then the order number.
            Pay("3PAY", "", If(p(4) = "", New String() {f.out_trade_no.value}, New String() {p(4), f.out_trade_no.value}))
            ' The ledger records 3.5 refunded, and the return's payment line is -3.5.
            Assert.Equal({"3.5", "-3.5"}, {Order(p(2), f.out_trade_no.value).Refunded.ToString, Val(oSet.XsFkItems.Single.Xsfk.fkje.value).ToString})
        Next
    End Sub

    <Fact>
    Public Sub CashGivesChange_CustomTendersTakeTheirName_UnknownTenderIsRefused()
        oSet.XsUse.Para.User1.Value = "Shop card"
        Sell("00000002")
        Pay("USER1", "2")
        ' An unknown tender id is refused with a message and books nothing.
        Pay("NOPAY", "")
        Assert.Equal("使用的支付方式没有设置", oFix.Single)
        Pay("XJJZ", "10")
        oSet.JzOk()
        ' Worked change: 6 less the 2 on the shop card leaves 4, so the 10 in cash books fkje 10
        ' and zqje 6.
        Assert.Equal({"2", "10", "6"}, {Xsfk("fkje", "fkfs = @p0", "Shop card"), Xsfk("fkje", "fkid = @p0", "XJJZ"), Xsfk("zqje", "fkid = @p0", "XJJZ")}.Select(Function(x) Val(x).ToString))
    End Sub

    <Fact>
    Public Sub TenderRules_SubtotalFirst_AmountCap_CombinationLimits()
        ' With Xsxj on, JZMore must run before any tender; maxNumeric caps a typed amount at 100.
        oSet.XsUse.Para.Xsxj.Value = "Y"
        oSet.XsUse.Para.maxNumeric.Value = "100"
        Settings("自定义结账组合限制|ZPJZ_可以组合的=USER", "自定义结账组合限制|XYK_不能组合的=XJ")
        Sell("00000002")
        Pay("XJJZ", "1")
        Assert.Equal("结账前请先按【小计】", oSet.XsUse.DisplayText)
        oSet.JZMore()
        ' 120 is above the cap, and the display names the cap.
        Pay("XJJZ", "120")
        Assert.Equal("收款数据大于[100]", oSet.XsUse.DisplayText)
        ' Cash of 1 is booked, and then ZPJZ and XYK are each refused beside it, giving the two
        ' messages counted below.
        For Each sId In {"XJJZ", "ZPJZ", "XYK"}
            Pay(sId, "1")
        Next
        Assert.Equal("XJJZ", oSet.XsFkItems.Single.Xsfk.fkid.value)
        Assert.Equal(2, oFix.Where(Function(x) x = "支付方式不允许与其中现有方式之一一起使用.").Count)
    End Sub

    <Fact>
    Public Sub UmsTerminal_ChargesOrRefundsWhatTheLineBooks_AfterCash_ChecksOut()
        oSet.XsUse.Para.Xyk_Interface.Value = "银联商务"
        Sell("00000002")
        ' Cash of 2 leaves 4 of the 6, which the card pays; its line's fkfs is the interface name.
        Pay("XJJZ", "2")
        Dim sCard As String = Code("6222", 16)
        Pay("XYK", "", sCard)
        Dim o As PayStandIn.PayOrder = Order("China_UMS", Xsfk("out_trade_no", "fkid = @p0", "XYK"))
        Assert.Equal({sCard, "4", "4"}, {o.Code, o.Je.ToString("0"), Val(Xsfk("fkje", "fkfs = @p0", "银联商务")).ToString})
        Sell("00000001", True)
        ' The C/T dialog gets T and then the order number, and the order records 3.5 refunded.
        Pay("XYK", "", "T", o.Od)
        Assert.Equal({"3.5", "-3.5"}, {Order("China_UMS", o.Od).Refunded.ToString, Val(Xsfk("fkje", "fkid = @p0 and fkje < @p1", "XYK", 0)).ToString})
    End Sub

    <Fact>
    Public Sub FacePayCharges_ThenTheShandongDeviceRefundsThatOrderOnAReturn()
        With oSet.XsUse.Para
            .FacePay_use.Value = "Y" : .FacePay_Com.Value = "COM3" : .Facepay_BaudRate.Value = "9600" : .Facepay_timeout.Value = "60"
        End With
        Dim sFace As String = Code("F", 12)
        Sell("00000002")
        Pay("YL_FACE", "", sFace)
        Dim sOd As String = Xsfk("out_trade_no", "fkid = @p0", "YL_FACE")
        Assert.Equal({sFace, "6"}, {Order("YL_Face_Pay", sOd).Code, Order("YL_Face_Pay", sOd).Je.ToString("0")})
        Sell("00000001", True)
        ' The return is refunded through SD_YL_PAY against the face-pay order, and its line is
        ' booked under YLPAY at -3.5.
        Pay("SD_YL_PAY", "", sOd)
        Assert.Equal(3.5D, Order("YL_Face_Pay", sOd).Refunded)
        Assert.Equal(-3.5, Val(Xsfk("fkje", "fkid = @p0", "YLPAY")))
    End Sub

    <Fact>
    Public Sub ScannedRedPacketPaysPart_ClearingGivesItBack_CheckoutMarksItUsed()
        ' @p0 is the vou id A1, @p1 its mode, @p2 the list id V1 and @p3 the amount 2.
        Server("insert into vou (id, vou_mode, je) values (@p0, @p1, @p3); insert into vou_list (pid, id) values (@p0, @p2)", "A1", "红包", "V1", 2)
        ' The same voucher is used three times: taken then cleared, taken then checked out, and
        ' finally refused.
        For i = 1 To 3
            Sell("00000002")
            Using New Cashier("A1:V1")
                oSet.VOU_Get()
            End Using
            ' Taking the voucher books a V:A1:V1 line and marks the list row L on the server.
            If i = 1 Then Assert.Equal({"V:A1:V1", "L"}, {oSet.XsFkItems.Single.Xsfk.fkid.value, Server("select zt from vou_list")})
            ' Clearing the sale sets the list row back to Y, so the voucher can be taken again.
            If i = 1 Then oSet.ClearMe() : Assert.Equal("Y", Server("select zt from vou_list"))
            If i = 2 Then Pay("XJJZ", "") : oSet.JzOk()
        Next
        ' The third attempt gives the only message.
        Assert.Equal({"此活动券已经使用:A1:V1"}, oFix)
        ' The checked-out sale kept the voucher's 2.
        Assert.Equal(2.0, Val(Xsfk("fkje", "fkid = @p0", "V:A1:V1")))
        ' A spend of 5 on Chips: the excluded Cola was never counted, so it takes nothing off.
        Server("insert into vou (id, vou_mode, je, tj_je) values (@p0, @p1, 1, 5); insert into vou_list (pid, id) values (@p0, @p2);" &
               "insert into vou_tj (pid, mode, id) values (@p0, 'SPNO', '00000002'), (@p0, 'SYS.例外控制.SPNO', '00000001')", "A2", "红包", "V2")
        Sell("00000001")
        oSet.XsUse.Text = "00000002"
        oSet.AddSp()
        Using New Cashier("A2:V2")
            oSet.VOU_Get()
        End Using
        Assert.Equal("V:A2:V2", oSet.XsFkItems.Single.Xsfk.fkid.value)
    End Sub

    <Fact>
    Public Sub FlashSaleVoucher_SellsItsItemAtTheSpecialPrice_AndPaysIt()
        ' The list row of F1 names item 00000002 at new price 4 and quantity 1.
        Server("insert into vou (id, vou_mode) values (@p0, @p1); insert into vou_list (pid, id, spno, new_price, order_sl) values (@p0, @p2, @p3, @p4, @p5)", "F1", "抢购", "V2", "00000002", 4, 1)
        Using New Cashier("F1:V2")
            oSet.VOU_Get()
        End Using
        ' With no sale open, taking the voucher sells its item at 4 rather than 6.
        Assert.Equal(4D, oSet.XsItems.Single.Xs.xsje.value)
        Pay("XJJZ", "")
        oSet.JzOk()
        ' Checkout marks the list row U and books the voucher line at 4.
        Assert.Equal({"U", "4"}, {Server("select zt from vou_list"), Val(Xsfk("fkje", "fkid = @p0", "V:F1:V2")).ToString})
    End Sub

    <Fact>
    Public Sub DeleteTheChosenPaymentLine_ThenAll_ThenLeaveCheckoutMode()
        Sell("00000002")
        Pay("USER1", "2")
        Pay("ZPJZ", "1")
        ' NowXsfk picks the USER1 line as the one DeleteXsfk removes.
        oSet.NowXsfk = oSet.XsFkItems(0)
        oSet.DeleteXsfk("")
        Assert.Equal("ZPJZ", oSet.XsFkItems.Single.Xsfk.fkid.value)
        oSet.DeleteAllXsfk("")
        ' Removing every line keeps checkout mode; a DeleteXsfk with no line left returns to sale
        ' mode.
        Assert.Equal(XsSetInfo.UiMode.JzMode, oSet.XsMode)
        oSet.DeleteXsfk("")
        Assert.Equal(XsSetInfo.UiMode.SaleMode, oSet.XsMode)
    End Sub

    <Fact>
    Public Sub ReturnSale_3PayRefundsTheChosenWeChatOrder_AboveWhatWasPaidIsRefused()
        Merchants()
        Dim sOd As String = PaidWeiXin(5)
        Sell("00000001", True)
        ' Digit 2 picks WeChat, then the order number follows.
        Pay("3PAY", "", "2", sOd)
        Assert.Equal(-3.5, Val(Xsfk("fkje", "fkid = @p0 and out_trade_no = @p1", "WXPAY", sOd)))
        ' Returning 00000002 would refund 6 more, above the 1.50 left of the 5, so it is refused.
        Sell("00000002", True)
        Using c As New Cashier("2", sOd)
            oSet.JzFs("3PAY", "")
            Assert.Contains("超过可退金额", c.Notes.Single)
        End Using
        ' No payment line is booked, and the order's refunded total stays at 3.5.
        Assert.Equal({0D, 3.5D}, {oSet.XsFkItems.Count, Order("weixin", sOd).Refunded})
    End Sub

    <Fact>
    Public Sub Canc3Pay_RevokesAWeChatOrAlipayOrder_LogsAndPrintsIt_OnlyOnce()
        Merchants()
        Dim sOd As String = PaidWeiXin(4), sAli As String = Code("T", 20)
        AliPayClass.Tools.MakeOrder(Nothing, Code("27"), "", 5, sAli, "", "", "", "")
        ' Each pass answers a provider digit (2 for WeChat, 1 for Alipay) and an order number; the
        ' third pass repeats the WeChat order.
        For Each p In {({"2", sOd}), ({"1", sAli}), ({"2", sOd})}
            Using New Cashier(p)
                oSet.Canc_3Pay()
            End Using
        Next
        Assert.True(Order("weixin", sOd).Revoked And Order("alipay", sAli).Revoked)
        oSet.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.Local_M)
        ' There is one xs_canc row per revocation, in order; the repeat added none.
        Assert.Equal("WXPAY|OK:" & sOd & ",ALIPAY|OK:" & sAli, oSet.AccXs.RunOneOne("select group_concat(canc_ms) from xs_canc", "xs_canc"))
        ' The revocation is printed to EscOut\Receipt.txt.
        Assert.Contains("已撤销->OK:" & sOd, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EscOut", "Receipt.txt")))
        Assert.Equal("订单已经撤销!不允许多次撤销!!", oFix.Single)
    End Sub

    <Fact>
    Public Sub PaidButUnrecordedOrder_SettlesTheSale_UnlessUsedHereOrAtHeadOffice_OrOfAnotherAmount()
        Merchants()
        Settings("alipay3|alipay3_md_1=0001", "alipay3|alipay3_Appid_1={a/<ALIPAY3_AES_KEY>}")
        ' Two WeChat orders of 3.5, the sale's price.
        Dim sOd As String = PaidWeiXin(3.5D), sOd2 As String = PaidWeiXin(3.5D), sAli As String = Code("T", 20)
        AliPayClass.Tools.MakeOrder(Nothing, Code("27"), "", 3.5D, sAli, "", "", "", "")
        Xsfk("count(*)", "1") ' the sales database is made first by its own DbFactory, as on a till in use
        ' sOd2 is recorded at head office under the current Ny, so it counts as already used
        ' there.
        Server("insert into xsfk values (@p0, @p1)", oSet.XsUse.Ny, sOd2)
        ' In order: sOd settles the sale, sOd again is found used locally, sOd2 is found used at
        ' head office, a 2.00 order differs from 3.5, and the Alipay order settles.
        For Each p In {({"2", sOd}), ({"2", sOd}), ({"2", sOd2}), ({"2", PaidWeiXin(2)}), ({"1", sAli})}
            Sell("00000001")
            Using New Cashier(p)
                oSet.check_3Pay_Cods_Have()
            End Using
        Next
        ' Only the first sOd pass and the Alipay pass book payment rows.
        Assert.Equal({sOd, sAli}, {Xsfk("out_trade_no", "fkid = @p0 and fkje = @p1", "WXPAY", 3.5), Xsfk("out_trade_no", "fkid = @p0 and fkje = @p1", "ALIPAY", 3.5)})
        Assert.Equal({"输入的OD码,在[本地数据库]已经被使用!", "输入的OD码,在[公司服务器]已经被使用!", "支付的金额不一致"}, oFix)
    End Sub

    ' An order these gateways have refunded in full is not taken as this sale's payment (MiYa has no
    ' branch in check_3Pay_Cods_Have).
    <Fact>
    Public Sub AnOrderRefundedInFull_IsNotRecovered()
        Gateways()
        For Each p In {({"CMB_Pay", "", "6"}), ({"TonLinkPay", "WeiXinPay|使用通联支付接口=Y", "2"}), ({"WFT_Class", "alipay|使用威富通支付接口=Y", "1"}), ({"YLPay", "新版银联支付|启用全部银联支付=Y", ""})}
            If p(1) <> "" Then Settings(p(1))
            ' Each ledger gets an order of 6, paid and then refunded in full, before the till
            ' looks it up.
            Dim sOd As String = Code("T", 20), o As PayStandIn.PayOrder = Nothing, oLedger As New PayStandIn.PayLedger(p(0))
            Assert.Null(oLedger.Pay(sOd, Code("28"), PayStandIn.PayLedger.sScanCode, 6, "T", "", o))
            Assert.Null(oLedger.Refund(sOd, 6, o))
            Sell("00000002")
            ' An entry with no digit passes only the order number.
            Using New Cashier({p(2), sOd}.Where(Function(x) x <> "").ToArray)
                oSet.check_3Pay_Cods_Have()
            End Using
            Assert.Equal({1, 0}, {oSet.XsItems.Count, oSet.XsFkItems.Count}) ' the sale is still open, unpaid
        Next
    End Sub
End Class
