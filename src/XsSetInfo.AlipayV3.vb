Imports smartOneLight
Imports System.Xml.Serialization
Imports System.Drawing

Partial Public Class XsSetInfo
    Implements IDisposable

    ''' <summary>
    ''' Receives a positive refund amount, because WanJiKa_Pay negates it first. Returns "OK", the
    ''' gateway's own message, or a string starting with "ERR".
    ''' </summary>
    Private Function start_WanJiKa_Refund(ByVal sGmId As String, ByVal nXsJe As Decimal, ByVal oWjPay As WanJiKA_Class.WanJiKa_Pay, ByRef oWj_Return As WanJiKA_Class.WanJiKA_Return) As String
        ' Builds the device label, e.g. Sc "012", Jqh "03", Sky "A1" gives "012店03收款机A1收款员".
        oWjPay.Config.device_no = XsUse.Sc + "店" + XsUse.Jqh + "收款机" + XsUse.Sky + "收款员"
        oWjPay.Config.je = nXsJe
        '扫描付款码
        Dim oFrm As New WeiXinPayClass.frm_Get_Dynamic_Id

        oFrm.ShowMode = WeiXinPayClass.WeiXinTools.E_Get_Id_Mode.Refund
        ' The amount arrived positive, so the scan form gets it negative again, e.g. 25 is shown
        ' as -25.
        oFrm.Je = nXsJe * -1
        oFrm.ShowDialog()
        sGmId = oFrm.sDynamic_Id
        ' With no scanned code the gateway is never called and order_no keeps whatever value it
        ' had.
        If sGmId = "" Then
            WeiXinPayClass.WeiXinTools.showMessage("没有扫描退货码!", WeiXinPayClass.frm_Message.Message_Icon.Info, "系统提示", ContentAlignment.MiddleCenter)
            Return "ERR:没有扫描退货码!"
        End If
        ' The scanned code becomes the order number that refund_Pay acts on.
        oWjPay.Config.order_no = sGmId

        RaiseEvent ShowVipForm("结账", "正在进行【万集卡】退货....", "", False)
        Dim sRetrun As String = ""
        Try
            ' refund_Pay yields "OK" or a message. A non-OK message is shown here and then
            ' returned unchanged at the end.
            sRetrun = oWjPay.refund_Pay
            If sRetrun = "OK" Then Return "OK"
            WeiXinPayClass.WeiXinTools.showMessage(sRetrun, WeiXinPayClass.frm_Message.Message_Icon.Err, "系统提示", ContentAlignment.MiddleCenter)
            RaiseEvent ShowVipForm("结账", "正在进行【万集卡】退货....", "", False)
        Catch ex As Exception
            ' A thrown exception is shown to the cashier and collapsed to the plain "ERR" result.
            Call Tools.ShowErr(ex, "")
            Return "ERR"
        Finally
            ' Finally also runs on the early Return "OK" and the Return "ERR", so the progress
            ' form always receives its closing call.
            RaiseEvent ShowVipForm("结账", "正在进行微信结账....", "", True)
        End Try
        Return sRetrun
    End Function
    ''' <summary>
    ''' 新万集卡支付
    ''' </summary>
    ''' <param name="sGmId"></param>
    ''' <param name="nXsje"></param>
    ''' <param name="sText"></param>
    ''' <param name="o3Pay_Return"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WanJiKa_Pay(sGmId As String, nXsje As Decimal, ByVal sText As String,
                             ByRef o3Pay_Return As WanJiKA_Class.WanJiKA_Return) As String
        ' Chooses the direction by the sign of nXsje: positive pays, negative refunds with the
        ' negated amount. Zero runs neither branch and returns "".
        Dim oWjPay As WanJiKA_Class.WanJiKa_Pay = Nothing
        Dim s3WAY As String = ""

        ' A Nothing result from Make_WanJiKA_Partner_Key is treated as the store not being enabled
        ' for this payment.
        oWjPay = Make_WanJiKA_Partner_Key()
        If oWjPay Is Nothing Then
            ShowFormFix("万集卡支付", "您所在的门店没有开通【万集卡支付】功能！！", "", False)
            Return "ERR"
        End If
        ' All three credentials must be non-blank. Or evaluates every operand, so each field must
        ' be non-Nothing for Trim to run.
        If oWjPay.Config.app_id.Trim = "" Or oWjPay.Config.mch_id.Trim = "" Or oWjPay.Config.app_key.Trim = "" Then
            ShowFormFix("万集卡支付", "您所在的门店【微信支付】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If

        '付款
        If nXsje > 0 Then s3WAY = start_WanJiKa_Pay(sGmId, nXsje, oWjPay, o3Pay_Return)

        '退货
        If nXsje < 0 Then s3WAY = start_WanJiKa_Refund(sGmId, nXsje * -1, oWjPay, o3Pay_Return)
        Return s3WAY
    End Function
    Private Function start_WanJiKa_Pay(sGmId As String, nXsJe As Decimal, oWjPay As WanJiKA_Class.WanJiKa_Pay, ByRef oWj_Return As WanJiKA_Class.WanJiKA_Return) As String
        Dim sStart_wj As String = ""

        sStart_wj = Tools.RIni(XsUse.Para.WcfParaSetupFile, "WANJIKA", "WANJIKA_Class_Tag", "goods_tag=huabei")
        Dim sAbz As String = ""
        ' Reads the order-number distinguishing mark from the WANJIKA section, defaulting to
        ' empty, and passes it on as Abz.
        sAbz = Tools.RIni(XsUse.Para.WcfParaSetupFile, "WANJIKA", "订单号区分标记", "")

        oWjPay.Config.Sc = XsUse.Sc
        oWjPay.Config.Skj = XsUse.Jqh
        oWjPay.Config.sky = XsUse.Sky
        oWjPay.Config.Abz = sAbz
        oWjPay.Config.payCode = sGmId
        oWjPay.Config.device_no = XsUse.Sc + "店" + XsUse.Jqh + "收款机" + XsUse.Sky + "收款员"
        oWjPay.Config.je = nXsJe
        oWjPay.Config.lsh = ""

        Dim sReturn_Pay As String = ""

        RaiseEvent ShowVipForm("结账", "正在进行[万集卡]结账....", "", False)
        Try
            ' Pay returns "OK" or a message. On an exception this function returns "ERR" before
            ' pay_Return is read, so oWj_Return keeps its previous value.
            sReturn_Pay = oWjPay.Pay
        Catch ex As Exception
            Call Tools.ShowErr(ex, "")
            Return "ERR"
        Finally
            RaiseEvent ShowVipForm("结账", "正在进行[万集卡]结账....", "", True)
        End Try
        ' pay_Return is handed back on every path that did not throw, failures included, so
        ' callers can inspect a rejected payment.
        oWj_Return = oWjPay.pay_Return
        If sReturn_Pay = "OK" Then Return "OK"
        WeiXinPayClass.WeiXinTools.showMessage(sReturn_Pay, WeiXinPayClass.frm_Message.Message_Icon.Err, "系统提示", ContentAlignment.MiddleCenter)
        Return sReturn_Pay
    End Function
    Private Function Thress_interface_Pay(ByVal sPay_Mode As String, sGmId As String, nXsJe As Decimal,
                                          ByRef sText As String, ByRef o3Pay_Return As Object) As String
        ' Any result other than "OK", including an empty string, is shown to the cashier before it
        ' is returned.
        Dim sReturn As String = Three_InterFace_Pay(sPay_Mode, sGmId, nXsJe, sText, o3Pay_Return)
        If sReturn <> "OK" Then WeiXinPayClass.WeiXinTools.showMessage(sReturn, WeiXinPayClass.frm_Message.Message_Icon.Info, "系统提示", ContentAlignment.MiddleCenter)
        Return sReturn
    End Function
    Private Function AliPay_GM(sGmId As String, nXsJe As Decimal,
                                   ByRef sText As String, ByRef o3Pay_Return As Object, ByRef sOld_od As String) As String
        ' Routing follows a fixed precedence: TonLink first, then WFT, then the generic
        ' third-party interface, and only then the store's own Alipay version. A store flagged for
        ' several gateways uses the first that matches.
        Dim s3Pay As String = ""

        If check_is_TonLink("alipay", sText) Then
            s3Pay = ""
            s3Pay = Tonlink_Pay_GM(sGmId, nXsJe, sText, o3Pay_Return, sOld_od)

            Return s3Pay
        End If

        If check_is_WFT("alipay", sText) Then
            s3Pay = ""
            ' In the WFT branch zero counts as a refund, because only amounts above zero take the
            ' pay call.
            If nXsJe > 0 Then
                s3Pay = WFT_Pay("alipay", sGmId, nXsJe, sText, o3Pay_Return)
            Else
                s3Pay = WFT_Refund(nXsJe, o3Pay_Return)
            End If
            Return s3Pay
        End If

        If check_is_TIP("alipay") Then
            Return Three_InterFace_Pay("ALIPAY", sGmId, nXsJe, sText, o3Pay_Return)
        End If

        ' Ver defaults to "1.0". "3.0" selects V3, "2.0" selects V2, and any other value falls
        ' through to the original AliPay routine.
        Dim sVer As String = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, "alipay", "Ver", "1.0")

        If UCase(sVer) = "3.0" Then Return AliPay_V3(sGmId, nXsJe, sText, o3Pay_Return, sOld_od)
        If UCase(sVer) = "2.0" Then Return AliPay_V2(sGmId, nXsJe, sText, o3Pay_Return, sOld_od)
        Return AliPay(sGmId, nXsJe, sText, o3Pay_Return, sOld_od)
    End Function
    Private Function AliPay_V3(sGmId As String, nXsJe As Decimal, ByRef sText As String, ByRef oAliReturn As Alipay_Class_V2.Alipay_Return_V2, ByRef sOld_od As String) As String
        ' Credentials are written into the shared alipay_Config_V2 fields and are validated
        ' immediately afterwards.
        MakeAliPay_Partner_Key_V3()
        If Alipay_Class_V2.alipay_Config_V2.app_Id.Trim = "" Or Alipay_Class_V2.alipay_Config_V2.privateKeyPem.Trim = "" Or Alipay_Class_V2.alipay_Config_V2.seller_id.Trim = "" Then
            ShowFormFix("支付宝V3", "您所在的门店没有开通【支付宝支付】功能！！", "", False)
            Return "ERR"
        End If
        XsUse.Text = ""
        Dim bBackAliPay As Boolean = False
        Dim s3Pay As String = ""
        ' A negative amount means refund. That path has no Try, so its exceptions reach the
        ' caller, while the pay path catches and shows them.
        If nXsJe < 0 Then
            RaiseEvent ShowVipForm("支付宝退款V3", "正在访问支付宝服务器(V3)...", "", False)
            s3Pay = StartBackAliPay_V3(nXsJe, oAliReturn)
            RaiseEvent ShowVipForm("支付宝退款V3", "正在访问支付宝服务器(V3)...", "", True)
            bBackAliPay = True
        Else
            Try
                RaiseEvent ShowVipForm("结账", "正在访问支付宝服务器(V3)...", "", False)
                s3Pay = StartAliPay_V3(sGmId, nXsJe, oAliReturn, sText, sOld_od)
            Catch ex As Exception
                Call Tools.ShowErr(ex, "")
            Finally
                RaiseEvent ShowVipForm("结账", "正在访问支付宝服务器(V2)...", "", True)
            End Try
        End If

        ' The missing-scan sentinel is returned without a message box.
        If s3Pay = "没有扫描条码" Then
            Return s3Pay
        End If
        ' A blank result is reported as a network failure rather than passing on as an empty
        ' string.
        If s3Pay.Trim = "" Then s3Pay = "因网络问题,不能支付"
        If s3Pay <> "OK" Then
            ShowFormFix("支付宝V3", s3Pay, "", False)
            Return s3Pay
        End If
        ' Reached only when s3Pay is "OK"; a missing response object is shown and returned as
        ' "ERR".
        If oAliReturn Is Nothing Then
            ShowFormFix("支付宝V3", "支付宝支付错误,可能网络原因,可能其他原因", "", False)
            Return "ERR"
        End If
        ' For refunds the caller's sText receives the signed amount, e.g. -12.50 becomes "-12.50".
        If bBackAliPay Then sText = nXsJe.ToString
        Return "OK"
    End Function
    Private Function StartAliPay_V3(ByVal sGmId As String, ByVal nJe As Decimal, ByRef oAliReturn As Alipay_Class_V2.Alipay_Return_V2, sInfo As String, ByRef sOld_od As String) As String
        If sGmId.Trim = "" Then Return "没有扫描条码"

        ' Builds the goods list from the current sale unless this is a member top-up.
        Dim oList As List(Of Alipay_Class_V2.Alipay_Goods_Detail_V2) = getNowSaleAliPayList_V2()
        Dim sAuthcode As String = sGmId
        Dim sBody As String = ""
        Dim sTitle As String = ""
        ' Builds the order prefix from store, the alipay_no_bz mark, machine and cashier, e.g.
        ' "012"+"A"+"-03-A1" gives "012A-03-A1".
        Dim s3od As String = XsUse.Sc + XsUse.Para.alipay_no_bz.Value + "-" + XsUse.Jqh + "-" + XsUse.Sky
        Dim oAli_Order As New Alipay_Class_V2.AliPay_Order_V2
        Dim s3Scno As String = XsUse.Sc
        Dim s3Return As String = "OK"
        Dim sUse_29_No As String = ""
        Dim sT_Use_29_No As String = ""
        ' A top-up replaces the basket with one line priced at the full amount, with sInfo stored
        ' as its goods_id.
        If sInfo.Contains("会员充值") Then
            oList.Clear()
            Dim oG2 As New Alipay_Class_V2.Alipay_Goods_Detail_V2 With {.alipay_goods_id = "示例会员", .goods_name = "会员充值", .goods_id = sInfo, .body = "会员充值", .goods_category = "会员", .quantity = "1", .price = nJe.ToString}
            oList.Add(oG2)
        End If
        sUse_29_No = Tools.RIni(XsUse.Para.WcfParaSetupFile, "alipay3", "使用空编号的门店", "")
        ' Stores named in 使用空编号的门店 send a blank store id. Every other store may override its
        ' number through alipay_store_id_<store>. sT_Use_29_No stays blank unless that override
        ' was read.
        If sUse_29_No <> "" And Tools.CheckScInList(sUse_29_No, XsUse.Sc) Then s3Scno = ""
        If s3Scno <> "" Then
            sT_Use_29_No = Tools.RIni(XsUse.Para.WcfParaSetupFile, "alipay3", "alipay_store_id_" + XsUse.Sc, "")
            If sT_Use_29_No <> "" Then
                s3Scno = sT_Use_29_No
            End If
        End If

        s3Return = oAli_Order.Make_Order(oAliReturn, oList, sAuthcode, s3od, sT_Use_29_No, nJe, s3Scno, XsUse.Jqh, XsUse.Sky, sOld_od,
                                             "", "", "92-")

        Dim Pay_Return As Alipay_Class_V2.Alipay_return_Pay = Nothing
        ' No return object is treated as a network problem, and the customer may still have been
        ' charged, hence the finance warning.
        If oAliReturn Is Nothing Then
            ShowFormFix("支付宝V2", "支付时发成网络问题!请稍后再试，如果顾客手机显示支付,请联系财务!", "", False)
            s3Return = "支付时发成网络问题!请稍后再试，如果顾客手机显示支付,请联系财务!"
        Else
            If oAliReturn.Pay_Return.isError Then
                Alipay_Class_V2.Tools_V2.showMessage(oAliReturn.Pay_Return.error_String, Alipay_Class_V2.frm_Message.Message_Icon.Err, "支付错误!!", System.Drawing.ContentAlignment.MiddleCenter)
                s3Return = oAliReturn.Pay_Return.error_String
            End If
            ' When the buyer still has to confirm, frm_wait_Pay is given the order object and the
            ' trade details. Its P_Return replaces the result.
            If oAliReturn.Pay_Return.is_WaitPay Then
                Dim oFrm As New Alipay_Class_V2.frm_wait_Pay

                oFrm.oALI = oAli_Order
                oFrm.Je = CDec(oAliReturn.Pay_Return.alipay_trade_pay_response.total_amount)
                oFrm.OD = oAliReturn.Pay_Return.alipay_trade_pay_response.out_trade_no
                oFrm.TD = oAliReturn.Pay_Return.alipay_trade_pay_response.trade_no
                oFrm.UD = oAliReturn.Pay_Return.alipay_trade_pay_response.buyer_user_id
                oFrm.ShowDialog()
                Dim s3P As String = oFrm.P_Return
                s3Return = s3P
            End If

        End If

        If s3Return = "OK" Then Return s3Return

        ' Any non-OK outcome is handed to Seek_Pay_Err on the same order object. Its answer
        ' replaces the earlier error text, so a payment confirmed later can still end as "OK".
        s3Return = ""
        s3Return = oAli_Order.Seek_Pay_Err()
        If s3Return <> "OK" Then
            ShowFormFix("支付宝", "【支付宝】本次支付失败!", "", False)
        End If
        Return s3Return
    End Function
    ''' <summary>
    ''' Refunds with nJe negative. The original order number comes from getBackOrder using the
    ''' till's cancel key, and the order is looked up before any refund is sent.
    ''' </summary>
    Private Function StartBackAliPay_V3(ByVal nJe As Decimal, ByRef oAliReturn As Alipay_Class_V2.Alipay_Return_V2) As String
        Dim sT_OD As String = ""
        Dim oAli_Order As New Alipay_Class_V2.AliPay_Order_V2

        Call Alipay_Class_V2.Tools_V2.getBackOrder(sT_OD, nJe, XsUse._CancKey)
        If sT_OD.Trim = "" Then Return "没有得到正确的订单号"

        oAliReturn = oAli_Order.Seek_Order(sT_OD)

        ' is_Can_refund must return exactly "OK". Anything else is shown and returned with a
        ' "不允许退款!" prefix.
        Dim sRt As String = oAliReturn.Seek_Return.is_Can_refund()
        If sRt <> "OK" Then
            Alipay_Class_V2.Tools_V2.showMessage("不允许退款!" + vbNewLine + sRt, Alipay_Class_V2.frm_Message.Message_Icon.Err, "查询失败!!", ContentAlignment.MiddleCenter)
            Return "不允许退款!" + vbNewLine + sRt
        End If
        ' The refund request takes a positive amount, e.g. nJe -30 is sent as 30.
        oAliReturn = oAli_Order.refund_Order(sT_OD, nJe * -1, XsUse.Sc, XsUse.Jqh, XsUse.Sky)
        If oAliReturn.Refund_Return.isError Then
            Alipay_Class_V2.Tools_V2.showMessage(oAliReturn.Refund_Return.error_String, Alipay_Class_V2.frm_Message.Message_Icon.Err, "退款失败!!", ContentAlignment.MiddleCenter)
            Return oAliReturn.Refund_Return.error_String
        End If
        Return "OK"
    End Function
    ''' <summary>
    ''' The three shared fields are blanked first, so a store with no matching entry leaves blanks
    ''' that AliPay_V3 rejects. Entries alipay3_*_1 onward are scanned, each value is AES-decrypted
    ''' with one fixed key, and the first entry whose md list matches the store wins.
    ''' </summary>
    Private Sub MakeAliPay_Partner_Key_V3()
        Dim s3Md As String = ""
        Dim s3AppId As String = ""
        Dim s3Sellerid As String = ""
        Dim s3PrivateKeyPem As String = ""
        Alipay_Class_V2.alipay_Config_V2.app_Id = ""
        Alipay_Class_V2.alipay_Config_V2.seller_id = ""
        Alipay_Class_V2.alipay_Config_V2.privateKeyPem = ""
        For i As Integer = 1 To 300
            s3Md = Tools.RIni(XsUse.Para.WcfParaSetupFile, "alipay3", "alipay3_md_" + i.ToString, "")
            s3AppId = Tools.RIni(XsUse.Para.WcfParaSetupFile, "alipay3", "alipay3_Appid_" + i.ToString, "")
            s3Sellerid = Tools.RIni(XsUse.Para.WcfParaSetupFile, "alipay3", "alipay3_Sellerid_" + i.ToString, "")
            s3PrivateKeyPem = Tools.RIni(XsUse.Para.WcfParaSetupFile, "alipay3", "alipay3_PrivateKeyPem_" + i.ToString, "")
            Dim s3Token As String = Tools.RIni(XsUse.Para.WcfParaSetupFile, "alipay3", "alipay3_Token_" + i.ToString, "")
            ' The scan stops at the first blank Appid, so entries after a numbering gap are never
            ' read, e.g. with entries 1, 2 and 4, entry 4 is ignored.
            If s3AppId.Trim = "" Then Exit Sub
            If CheckStrInList(s3Md, XsUse.Para.Scno.Value, 4) Then
                Dim key As String = "<ALIPAY3_AES_KEY>"
                Alipay_Class_V2.alipay_Config_V2.app_Id = EnDe.EnDe.DeAes(s3AppId, key)
                Alipay_Class_V2.alipay_Config_V2.seller_id = EnDe.EnDe.DeAes(s3Sellerid, key)
                Alipay_Class_V2.alipay_Config_V2.privateKeyPem = EnDe.EnDe.DeAes(s3PrivateKeyPem, key)
                Alipay_Class_V2.alipay_Config_V2.app_auth_token = EnDe.EnDe.DeAes(s3Token, key)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' 检查是否用第三方接口付款
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function check_is_TIP(ByVal sPay_Mode As String) As Boolean
        Dim sTIP As String = ""
        ' The flag defaults to "N", and UCase makes "y" count as well as "Y".
        sTIP = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, sPay_Mode, "使用第三方支付接口", "N")
        If UCase(sTIP) = "Y" Then Return True
        Return False
    End Function
    Private Function check_is_WFT(ByVal sPay_Mode As String, sCheck As String) As Boolean
        ' Member top-ups never go through WFT. Unlike check_is_TIP, the flag here must be exactly
        ' "Y".
        If sCheck.Contains("会员充值") Then Return False
        '微信,支付宝,通联支付,威富通
        Dim sTIP As String = ""
        Dim sNo_weifutong As String = ""
        sTIP = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, sPay_Mode, "使用威富通支付接口", "N")
        If sTIP <> "Y" Then Return False

        sNo_weifutong = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, "威富通", "不使用威富通的门店", "")

        ' The exclusion setting works as a switch: blank or "都不使用" disables WFT, and "都使用" enables
        ' it without the merchant-id check below. Any other value is a store list that excludes
        ' the stores it names.
        If sNo_weifutong = "" Then Return False
        If sNo_weifutong = "都使用" Then Return True
        If sNo_weifutong = "都不使用" Then Return False
        If CheckStrInList(sNo_weifutong, XsUse.Para.Scno.Value, 4) Then Return False

        Dim s3Sc As String = ""
        ' A store left unexcluded by the list still needs its own MCH_ID_SC_<store> merchant id,
        ' or WFT is not used.
        s3Sc = Tools.RIni(XsUse.Para.WcfParaSetupFile, "威富通", "MCH_ID_SC_" + XsUse.Para.Scno.Value, "")
        If s3Sc.Trim = "" Then Return False

        Return True

    End Function
    Private Function check_is_TonLink(ByVal sPay_Mode As String, sCheck As String) As Boolean
        ' Same switch logic as check_is_WFT for TonLink, but it needs no per-store merchant id.
        If sCheck.Contains("会员充值") Then Return False

        Dim sTIP As String = ""
        Dim sNo_weifutong As String = ""
        sTIP = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, sPay_Mode, "使用通联支付接口", "N")
        If sTIP <> "Y" Then Return False

        sNo_weifutong = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, "通联支付", "不使用通联支付的门店", "")

        If sNo_weifutong = "" Then Return False
        If sNo_weifutong = "都使用" Then Return True
        If sNo_weifutong = "都不使用" Then Return False
        If CheckStrInList(sNo_weifutong, XsUse.Para.Scno.Value, 4) Then Return False


        Return True

    End Function
    ''' <summary>
    ''' 第三方接口付款
    ''' </summary>
    ''' <param name="sPay_Mode"></param>
    ''' <param name="sGmId"></param>
    ''' <param name="nXsJe"></param>
    ''' <param name="sText"></param>
    ''' <param name="o3Pay_Return"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Three_InterFace_Pay(ByVal sPay_Mode As String, sGmId As String, nXsJe As Decimal,
                                     ByRef sText As String, ByRef o3Pay_Return As Object) As String
        Dim s3Way As String = ""
        s3Way = Pay_Three_Gm(sPay_Mode, sGmId, nXsJe, sText, o3Pay_Return)
        Return s3Way
    End Function
    Private Function Pay_Three_Gm(ByVal sPay_Mode As String, sGmId As String, nXsJe As Decimal,
                                     ByRef sText As String, ByRef o3Pay_Return As Object) As String
        Dim sThree_Type As String = ""
        ' This text is the result whenever the configured interface type matches no Case.
        Dim s3Way As String = "ERR:没有发现第三方接口文件."
        Dim s3Info3 As String = ""
        sThree_Type = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile,
                                                                    sPay_Mode, "第三方接口类型", "")
        ' Both the Latin name and the Chinese name select MiYa, and UCase makes the Latin one
        ' case-insensitive.
        Select Case UCase(sThree_Type)
            Case "MIYA", "米雅"
                ' Encodes each sale line as code,name,price,quantity with "|" between lines. A
                ' non-numeric barcode is replaced by spno, e.g. "6901234,Cola,3.5,2|".
                For Each oItem In XsItems
                    If Not IsNumeric(oItem.Xs.tm.value) Then
                        s3Info3 += oItem.Xs.spno.value + ","
                    Else
                        s3Info3 += oItem.Xs.tm.value + ","
                    End If
                    s3Info3 += oItem.Xs.longmc.value + ","
                    s3Info3 += oItem.Xs.lsj.value.ToString + ","
                    s3Info3 += oItem.Xs.xssl.value.ToString + "|"
                Next
                ' Drops the final "|". The basket must hold at least one line for this length to
                ' be valid.
                s3Info3 = Mid(s3Info3, 1, s3Info3.Length - 1)
                ' Zero and negative amounts both take the refund path, which needs a scanned
                ' refund code.
                If nXsJe > 0 Then
                    s3Way = Pay_MiYa(sPay_Mode, sGmId, nXsJe, sText, s3Info3, o3Pay_Return)
                Else
                    '扫描付款码
                    Dim oFrm As New MiYa_Pay.frm_Get_Dynamic_Id
                    oFrm.pay_Mode = sPay_Mode
                    oFrm.ShowMode = MiYa_Pay.MiYa_Tools.E_Get_Id_Mode.Refund
                    oFrm.Je = nXsJe * -1
                    oFrm.ShowDialog()
                    sGmId = oFrm.sDynamic_Id
                    ' An empty scan returns a message and never calls the refund gateway.
                    If sGmId = "" Then Return "没有输入退货码."
                    s3Way = Pay_MiYa_TH(sPay_Mode, sGmId, nXsJe, sText, s3Info3, o3Pay_Return)
                End If
        End Select
        Return s3Way
    End Function

    Private Function make_Wft_OD() As String
        '31_20170420164100011111ABS123

        Dim s3Od As String = ""
        ' Builds the order number from "31_", a seconds timestamp, store, machine, milliseconds
        ' and a random part from getRndNumber. The millisecond and random parts separate orders
        ' created in the same second.
        s3Od = "31_" + Format(DateTime.Now, "yyyyMMddHHmmss") + XsUse.Sc + XsUse.Jqh + Format(DateTime.Now, "fff") + StringHelper.getRndNumber(3, 0)
        Return s3Od
    End Function
    Private Function make_Wft_Refund_OD() As String
        Dim s3Od As String = ""
        ' Builds the refund order number the same way with a "34_" prefix, and calls getRndNumber
        ' with 2 instead of 3.
        s3Od = "34_" + Format(DateTime.Now, "yyyyMMddHHmmss") + XsUse.Sc + XsUse.Jqh + Format(DateTime.Now, "fff") + StringHelper.getRndNumber(2, 0)
        Return s3Od
    End Function

End Class
