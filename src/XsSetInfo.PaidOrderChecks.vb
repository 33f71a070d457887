Imports Esc_Print

Imports System.Security.Cryptography
Imports bralaLorTableInfo
Imports System.Linq
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data.SqlClient
Imports DbFactory


Partial Public Class XsSetInfo
    Implements IDisposable

#Region "3Pay_Check"
    '检查此单是否有扫码支付
    Public Sub check_3Pay_Cods_Have()
        ' Works out the amount still due, asks the payment provider about the sale's scanned-code
        ' order, and checks that the payment is from today and equals that amount. Only then does
        ' it record the payment and complete the sale. Every failed check shows a message and
        ' returns with the sale unchanged.
        Dim oPayInfo As Object = Nothing
        ' The amount due is the sale total minus what has already been paid. For example, a total
        ' of 58.50 with 20.00 already paid gives djje = 38.50.
        Dim sHxje As Decimal = Hjje(HjMode.XS)
        Dim djje = sHxje
        Dim fkje = GetFkje()
        Dim Pay_name = ""

        djje = sHxje - fkje

        ' A sale with no items has nothing to settle, so the query is refused before any provider
        ' is contacted.
        If Me.XsItems.Count <= 0 Then
            RaiseEvent ShowVipFormFix("支付查询", "没有销售信息,不能使用此功能!", "FIX", False)
            Return
        End If


        ' Zero or a negative amount due means the sale is fully paid or is a refund. Both are
        ' rejected because every check below compares against a positive amount due.
        If djje <= 0 Then
            RaiseEvent ShowVipFormFix("支付查询", "此功能不支持【退货】查询!", "FIX", False)
            Return
        End If

        Dim sRetMode As String = ""
        Dim sRetOd As String = ""
        Dim sRetInfo As String = ""

        Dim isWft As Boolean = False
        Dim isPosTonLink As Boolean = False
        Dim sToPayMode As String

        Dim oPayMode As String = ""


        '检查有无 －查询所有银联订单
        sRetMode = check_All_Yl()

        ' The provider is picked by check_All_Yl first. Only if that returns an empty string does
        ' the code ask get3PaySelect, and an empty result from both ends the query.
        If sRetMode = "" Then
            sRetMode = get3PaySelect(-999999)
        End If

        If sRetMode = "" Then Return

        oPayMode = sRetMode

        sToPayMode = oPayMode

        ' The WXPAY code is changed to WEIXINPAY only in sToPayMode, which is passed to the WFT
        ' and TonLink routing checks. sRetMode keeps WXPAY for the branches below.
        If (UCase(sRetMode) = "WXPAY") Then sToPayMode = "WEIXINPAY"


        '------------------------------
        '////全部银联//////////////
        '------------------------------

        If sRetMode = "YLPAY_ALL" Then
            ' Each provider branch follows the same order. It gets the order number, stops if the
            ' local check returns Have or ERR, asks the provider, then checks the paid date and
            ' the paid amount.
            Dim sYlPay As YLPay.YL_Pay = Nothing
            sYlPay = MakeYL_Partner_Key()

            sRetOd = sYlPay.Get_Od

            If sRetOd = "" Then Return

            sRetInfo = check_Local_Cods_Have(sRetOd)

            ' The text is upper-cased on both sides, so any letter case of Have or ERR stops here.
            ' Any other result goes on to the provider query.
            If sRetInfo.ToUpper = "Have".ToUpper Or sRetInfo.ToUpper = "ERR" Then Return

            sRetInfo = Check_Yl_Have_By_Order(sYlPay, sRetOd)

            If sRetInfo.ToUpper = "ERR" Then
                RaiseEvent ShowVipFormFix("支付查询失败", "[银联服务器]查询发生错误!", "FIX", False)
                Return
            Else
                If sRetInfo.ToUpper <> "HAVE" Then
                    RaiseEvent ShowVipFormFix("重新支付", "支付查询失败,需要【重新支付】", "FIX", False)
                    Return
                End If
            End If

            Dim oYLPay As YLPay.YL_Return
            ' Seek is called again after Check_Yl_Have_By_Order, because that helper returns only
            ' a status string. This call supplies the object whose time and amount are checked.
            oYLPay = sYlPay.Seek("银行订单号", sRetOd)

            If oYLPay Is Nothing Then Return

            ' The date is checked under the YLPAY_NEW code, one of the six codes that
            ' check_Order_DateTime_CanUse accepts.
            If check_Order_DateTime_CanUse("YLPAY_NEW", oYLPay.originalTransactionTime) = False Then
                RaiseEvent ShowVipFormFix("重新支付", "此支付的支付时间太久,请告知财务", "FIX", False)
                Return
            End If

            ' The provider amount is in cents. For 38.50 due, djje * 100 is 3850, so only an
            ' amount of exactly 3850 passes.
            If Val(oYLPay.amount) <> Convert.ToDouble(djje * 100) Then
                RaiseEvent ShowVipFormFix("重新支付", "支付的金额不一致", "FIX", False)
                Return
            End If

            oPayInfo = oYLPay

            ' sRetMode stays YLPAY_ALL, which matches none of the later branch tests, so this
            ' payment is not queried again below.
            sRetMode = "YLPAY_ALL"
            Pay_name = "银联支付NEW"
        End If


        ' Only ALIPAY and WXPAY can be routed to WFT or TonLink. If neither routing check is true,
        ' they fall through to their direct branches further down.
        If sRetMode.ToUpper = "ALIPAY" Or sRetMode.ToUpper = "WXPAY" Then
            If check_is_WFT(sToPayMode, "") Then
                isWft = True
            End If

            ' TonLink is checked after WFT and clears isWft, so when both checks are true only the
            ' TonLink branch runs.
            If check_is_TonLink(sToPayMode, "") Then
                isWft = False
                isPosTonLink = True
            End If
        End If

        'WFT-威富通的检查
        If isWft Then
            If sRetMode.ToUpper = "ALIPAY" Then Pay_name = "支付宝"
            If sRetMode.ToUpper = "WXPAY" Then Pay_name = "微信支付"

            Dim sWft As New WFT_Class.WFT_Pay_Class
            MakeWFT_Partner_Key(sWft)
            sRetOd = sWft.Get_Od

            If sRetOd = "" Then Return

            sRetInfo = check_Local_Cods_Have(sRetOd)

            If sRetInfo.ToUpper = "Have".ToUpper Or sRetInfo.ToUpper = "ERR" Then Return

            ' out_trade_no is set on the WFT object here as well as inside
            ' Check_WFT_Have_By_Order, so p_Seek_Return below refers to this same order.
            sWft.out_trade_no = sRetOd

            sRetInfo = Check_WFT_Have_By_Order(sWft, sRetOd)

            If sRetInfo.ToUpper = "ERR" Then
                RaiseEvent ShowVipFormFix("支付查询失败", "[微信服务器]查询发生错误!", "FIX", False)
                Return
            Else
                If sRetInfo.ToUpper <> "HAVE" Then
                    RaiseEvent ShowVipFormFix("重新支付", "支付查询失败,需要【重新支付】", "FIX", False)
                    Return
                End If
            End If

            Dim oWft As WFT_Class.WFT_Pay_Return
            oWft = sWft.p_Seek_Return

            If oWft Is Nothing Then Return

            ' Only the first eight characters of time_end are passed, and they are compared with
            ' today's date in yyyyMMdd form.
            If check_Order_DateTime_CanUse("WFT", Mid(oWft.time_end, 1, 8)) = False Then
                RaiseEvent ShowVipFormFix("重新支付", "此支付的支付时间太久,请告知财务", "FIX", False)
                Return
            End If

            If Val(oWft.total_fee) <> Convert.ToDouble(djje * 100) Then
                RaiseEvent ShowVipFormFix("重新支付", "支付的金额不一致", "FIX", False)
                Return
            End If

            oPayInfo = oWft

            ' Changing sRetMode to WFT keeps the ALIPAY and WXPAY direct branches below from
            ' running for the same payment. WFT is also the mode name later passed to SetXsFkXx.
            sRetMode = "WFT"

        End If

        '通联代码
        If isPosTonLink Then
            If sRetMode.ToUpper = "ALIPAY" Then Pay_name = "支付宝"
            If sRetMode.ToUpper = "WXPAY" Then Pay_name = "微信支付"

            Dim oTLP As TonLinkPay.TonLink_Pay = Nothing

            oTLP = MakeTonLink_Partner_Key()
            sRetOd = oTLP.Get_Od

            If sRetOd = "" Then Return

            sRetInfo = check_Local_Cods_Have(sRetOd)

            If sRetInfo.ToUpper = "Have".ToUpper Or sRetInfo.ToUpper = "ERR" Then Return

            sRetInfo = Check_TL_Have_By_Order(oTLP, sRetOd)

            If sRetInfo.ToUpper = "ERR" Then
                RaiseEvent ShowVipFormFix("支付查询失败", "[微信服务器]查询发生错误!", "FIX", False)
                Return
            Else
                If sRetInfo.ToUpper <> "HAVE" Then
                    RaiseEvent ShowVipFormFix("重新支付", "支付查询失败,需要【重新支付】", "FIX", False)
                    Return
                End If
            End If

            Dim oTL As TonLinkPay.TonLink_Return

            oTL = oTLP.seek(sRetOd, False)

            If oTL Is Nothing Then Return

            ' TONLINK matches the Tonlink code in check_Order_DateTime_CanUse, because both sides
            ' are upper-cased there.
            If check_Order_DateTime_CanUse("TONLINK", oTL.fintime) = False Then
                RaiseEvent ShowVipFormFix("重新支付", "此支付的支付时间太久,请告知财务", "FIX", False)
                Return
            End If

            If Val(oTL.trxamt) <> Convert.ToDouble(djje * 100) Then
                RaiseEvent ShowVipFormFix("重新支付", "支付的金额不一致", "FIX", False)
                Return
            End If

            oPayInfo = oTL

            ' Setting sRetMode to this name skips the later ALIPAY and WXPAY branches and becomes
            ' the recorded payment mode.
            sRetMode = "通联支付"

        End If


        'Wxpay-微信支付
        '-------------------------------------------
        'WxPay---Start---微信支付
        '-------------------------------------------
        If sRetMode.ToUpper = "Wxpay".ToUpper Then
            Dim sWx As WeiXinPayClass.WeiXin_Order_Pay = Nothing

            sWx = MakeWeiXinPay_Partner_Key()
            sRetOd = sWx.Get_Od

            If sRetOd = "" Then Return

            sRetInfo = check_Local_Cods_Have(sRetOd)

            If sRetInfo.ToUpper = "Have".ToUpper Or sRetInfo.ToUpper = "ERR" Then Return

            sRetInfo = Check_WeiXin_Have_By_Order(sWx, sRetOd)

            If sRetInfo.ToUpper = "ERR" Then
                RaiseEvent ShowVipFormFix("支付查询失败", "[微信服务器]查询发生错误!", "FIX", False)
                Return
            Else
                If sRetInfo.ToUpper <> "HAVE" Then
                    RaiseEvent ShowVipFormFix("重新支付", "支付查询失败,需要【重新支付】", "FIX", False)
                    Return
                End If
            End If

            Dim oWx As WeiXinPayClass.WeiXin_ReturnCode_Pay
            oWx = sWx.oReturn_Pay

            If oWx Is Nothing Then Return

            ' sRetMode is still WXPAY here, which is one of the codes the date check accepts.
            If check_Order_DateTime_CanUse(sRetMode, Mid(oWx.time_end, 1, 8)) = False Then
                RaiseEvent ShowVipFormFix("重新支付", "此支付的支付时间太久,请告知财务", "FIX", False)

                Return
            End If

            ' total_fee is in cents and is compared directly with djje * 100. For example, 38.50
            ' due needs a total_fee of 3850.
            If oWx.total_fee <> djje * 100 Then
                RaiseEvent ShowVipFormFix("重新支付", "支付的金额不一致", "FIX", False)
                Return
            End If

            oPayInfo = oWx
            Pay_name = "微信支付"
        End If


        '-------------------------------------------
        'WxPay---End---微信支付
        '-------------------------------------------

        '-------------------------------------------
        'AliPay---Start---支付宝
        '-------------------------------------------

        If sRetMode.ToUpper = "Alipay".ToUpper Then
            Dim sAli As New Alipay_Class_V2.AliPay_Order_V2
            ' The Alipay configuration is built separately from sAli. Check_AliPay_Have_By_Order
            ' reads app_Id from the shared alipay_Config_V2 rather than from the order object.
            MakeAliPay_Partner_Key_V3()
            sRetOd = sAli.Get_Od

            If sRetOd = "" Then Return

            sRetInfo = check_Local_Cods_Have(sRetOd)

            If sRetInfo.ToUpper = "Have".ToUpper Or sRetInfo.ToUpper = "ERR" Then Return

            sRetInfo = Check_AliPay_Have_By_Order(sAli, sRetOd)

            If sRetInfo.ToUpper = "ERR" Then
                RaiseEvent ShowVipFormFix("支付查询失败", "[支付宝服务器]查询发生错误!", "FIX", False)
                Return
            Else
                If sRetInfo.ToUpper <> "HAVE" Then
                    RaiseEvent ShowVipFormFix("重新支付", "支付查询失败,需要【重新支付】", "FIX", False)
                    Return
                End If
            End If

            Dim oAli As Alipay_Class_V2.Alipay_Return_V2
            oAli = sAli.p_Return
            If oAli Is Nothing Then Return

            Dim alipay_trade_query_response As String = oAli.Seek_Return.alipay_trade_query_response.send_pay_date
            ' The dashes are removed so that the first eight characters of send_pay_date can be
            ' compared with today's yyyyMMdd.
            alipay_trade_query_response = Replace(alipay_trade_query_response, "-", "")
            If check_Order_DateTime_CanUse(sRetMode, Mid(alipay_trade_query_response, 1, 8)) = False Then
                RaiseEvent ShowVipFormFix("重新支付", "此支付的支付时间太久,请告知财务", "FIX", False)
                Return
            End If


            ' Unlike the other branches, total_amount is read in whole currency units rather than
            ' cents. For example, "38.50" gives 38.5, which equals djje = 38.50.
            Dim aliPayMoney As Decimal = Val(oAli.Seek_Return.alipay_trade_query_response.total_amount)

            If aliPayMoney <> djje Then
                RaiseEvent ShowVipFormFix("重新支付", "支付的金额不一致:订单金额:" & aliPayMoney.ToString & ",当前金额:" & djje.ToString, "FIX", False)
                Return
            End If

            oPayInfo = oAli
            Pay_name = "支付宝"
        End If


        '-------------------------------------------
        'CMBPay---Start---招行支付
        '-------------------------------------------

        If sRetMode.ToUpper = "CMBPAY".ToUpper Then
            Dim sCmb As CMB_Pay.CMB_Pay_Class = Nothing

            sCmb = MakeCMB_Partner_Key()
            sRetOd = sCmb.Get_Od

            If sRetOd = "" Then Return

            sRetInfo = check_Local_Cods_Have(sRetOd)

            If sRetInfo.ToUpper = "Have".ToUpper Or sRetInfo.ToUpper = "ERR" Then Return

            sRetInfo = Check_CMBPay_Have_By_Order(sCmb, sRetOd)

            If sRetInfo.ToUpper = "ERR" Then
                RaiseEvent ShowVipFormFix("支付查询失败", "[招行支付]查询发生错误!", "FIX", False)
                Return
            Else
                If sRetInfo.ToUpper <> "HAVE" Then
                    RaiseEvent ShowVipFormFix("重新支付", "【招行支付】支付查询失败,需要【重新支付】", "FIX", False)
                    Return
                End If
            End If

            ' The CMB order date and amount are read straight from p_Seek_Return, which the query
            ' in Check_CMBPay_Have_By_Order fills in.
            If check_Order_DateTime_CanUse(sRetMode, Mid(sCmb.p_Seek_Return.body.orderDate, 1, 8)) = False Then
                RaiseEvent ShowVipFormFix("重新支付", "此支付的支付时间太久,请告知财务", "FIX", False)
                Return
            End If

            ' totalAmt is in cents, like the other providers apart from Alipay.
            If Val(sCmb.p_Seek_Return.body.totalAmt) <> djje * 100 Then
                RaiseEvent ShowVipFormFix("重新支付", "【招行支付】支付的金额不一致", "FIX", False)

                Return
            End If

            oPayInfo = sCmb.p_Seek_Return
            Pay_name = "招行支付"
        End If



        '---------------------------------------------
        'CMBPay---End---CMBPay
        '---------------------------------------------

        If oPayInfo Is Nothing Then Return

        ' The sale is moved into JzMode before the payment is recorded, so that SetXsFkXx and JzOk
        ' run in settlement mode.
        If XsMode <> UiMode.JzMode Then JzChgJzMode()

        ' The payment is recorded under sRetMode, the display name and the whole amount due, with
        ' the provider's response object attached. After that, JsSkje runs, P_interNet_Pay is set,
        ' and JzOk completes the sale, in that order.
        SetXsFkXx(sRetMode, Pay_name, djje, False, "CHANGE", Nothing, oPayInfo)
        JsSkje()
        XsUse.P_interNet_Pay = True
        JzOk()

    End Sub

    ''' <summary>
    ''' Returns True only when the mode is one of WXPAY, ALIPAY, WFT, TONLINK, CMBPAY or YLPAY_NEW
    ''' (in any letter case) and the first eight characters equal today's yyyyMMdd. Any other mode,
    ''' or a payment from an earlier day, returns False.
    ''' </summary>
    Private Function check_Order_DateTime_CanUse(ByVal sPay_Mode As String, ByVal sOrder_datetime As String) As Boolean
        ' Nothing and an empty string are both rejected before Mid is used.
        If sOrder_datetime Is Nothing Then Return False
        If sOrder_datetime = "" Then Return False

        If sPay_Mode.ToUpper = "Wxpay".ToUpper And Mid(sOrder_datetime, 1, 8) = Format(Date.Now, "yyyyMMdd") Then Return True
        If sPay_Mode.ToUpper = "Alipay".ToUpper And Mid(sOrder_datetime, 1, 8) = Format(Date.Now, "yyyyMMdd") Then Return True
        If sPay_Mode.ToUpper = "WFT".ToUpper And Mid(sOrder_datetime, 1, 8) = Format(Date.Now, "yyyyMMdd") Then Return True
        If sPay_Mode.ToUpper = "Tonlink".ToUpper And Mid(sOrder_datetime, 1, 8) = Format(Date.Now, "yyyyMMdd") Then Return True
        If sPay_Mode.ToUpper = "CMBPAY".ToUpper And Mid(sOrder_datetime, 1, 8) = Format(Date.Now, "yyyyMMdd") Then Return True
        If sPay_Mode.ToUpper = "YLPAY_NEW".ToUpper And Mid(sOrder_datetime, 1, 8) = Format(Date.Now, "yyyyMMdd") Then Return True

        Return False
    End Function

    '检查微信支付是否完成
    '-------------------------------------------
    'WxPay---Start---微信支付
    '-------------------------------------------
    Private Function Check_WeiXin_Have_By_Order(oWxPay As WeiXinPayClass.WeiXin_Order_Pay, ByVal sOd As String) As String
        ' Returns ERR when the payment object or its appid, mch_id or key is missing. Returns the
        ' Seek_Pay_Err text when that is not OK, and Have when the order is found.
        Dim sRet As String = ""

        If oWxPay Is Nothing Then
            ShowFormFix("微信支付", "您所在的门店没有开通【微信支付】功能！！", "", False)
            Return "ERR"
        End If

        If oWxPay.config.appid.Trim = "" Or oWxPay.config.mch_id.Trim = "" Or oWxPay.config.key.Trim = "" Then
            ShowFormFix("微信支付", "您所在的门店【微信支付】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If

        ' The status event is raised with False before the query and again with True after it,
        ' wrapping the provider call.
        RaiseEvent ShowVipForm("查询【微信】状态", "正在查询【微信支付】 状态...", "", False)
        ' The order number must be set on orderInfo before Seek_Pay_Err, because the query takes
        ' no order argument.
        oWxPay.orderInfo.out_trade_no = sOd

        sRet = oWxPay.Seek_Pay_Err("")
        RaiseEvent ShowVipForm("查询【微信】状态", "正在查询【微信支付】 状态...", "", True)

        If sRet <> "OK" Then Return sRet

        Return "Have"
    End Function
    '-------------------------------------------
    'WxPay---END---微信支付
    '-------------------------------------------


    Private Function Check_CMBPay_Have_By_Order(ByVal oCmb As CMB_Pay.CMB_Pay_Class, ByVal sOd As String) As String
        ' Same contract as the other helpers: ERR for a missing object or empty aid, the query's
        ' text on failure, and Have on OK.
        Dim sRet As String = ""

        If oCmb Is Nothing Then
            ShowFormFix("招行支付", "您所在的门店没有开通【招行支付】功能！！", "", False)
            Return "ERR"
        End If

        If oCmb.oPay_Para.aid = "" Then
            ShowFormFix("招行支付", "您所在的门店【招行支付】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If

        RaiseEvent ShowVipForm("查询【招行支付】状态", "正在查询【招行支付】 状态...", "", False)
        ' merOrderNo carries the order number into Seek_Pay_Err, and the result is later read back
        ' from p_Seek_Return.
        oCmb.oPay_Para.merOrderNo = sOd

        sRet = oCmb.Seek_Pay_Err("")
        RaiseEvent ShowVipForm("查询【招行支付】状态", "正在查询【招行支付】 状态...", "", True)

        If sRet <> "OK" Then Return sRet

        Return "Have"
    End Function


    Private Function Check_AliPay_Have_By_Order(ByVal oAliPay As Alipay_Class_V2.AliPay_Order_V2, ByVal sOd As String) As String
        Dim sRet As String = ""

        If oAliPay Is Nothing Then
            ShowFormFix("支付宝", "您所在的门店没有开通【支付宝】功能！！", "", False)
            Return "ERR"
        End If

        ' The Alipay check reads the shared static alipay_Config_V2, not a setting on the passed
        ' object.
        If Alipay_Class_V2.alipay_Config_V2.app_Id = "" Then
            ShowFormFix("支付宝", "您所在的门店【支付宝】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If

        RaiseEvent ShowVipForm("查询【支付宝】状态", "正在查询【支付宝】 状态...", "", False)
        oAliPay.oPara_Order.out_trade_no = sOd

        sRet = oAliPay.Seek_Pay_Err("")
        RaiseEvent ShowVipForm("查询【支付宝】状态", "正在查询【支付宝】 状态...", "", True)

        If sRet <> "OK" Then Return sRet

        Return "Have"
    End Function

    Private Function Check_WFT_Have_By_Order(ByVal oWFT As WFT_Class.WFT_Pay_Class, ByVal sOd As String) As String
        Dim sRet As String = ""

        If oWFT Is Nothing Then
            ShowFormFix("威富通", "您所在的门店没有开通【威富通】功能！！", "", False)
            Return "ERR"
        End If

        ' Only mch_id is required here before the query runs.
        If oWFT.mch_id = "" Then
            ShowFormFix("威富通", "您所在的门店【威富通】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If

        RaiseEvent ShowVipForm("查询【威富通】状态", "正在查询【威富通】 状态...", "", False)
        oWFT.out_trade_no = sOd

        ' The query is sent with the TD argument, and the order number comes from out_trade_no set
        ' just above.
        sRet = oWFT.Seek_Pay_Err("TD", "")
        RaiseEvent ShowVipForm("查询【威富通】状态", "正在查询【威富通】 状态...", "", True)

        If sRet <> "OK" Then Return sRet

        Return "Have"
    End Function

    ''' <summary>
    ''' Unlike the other helpers, this one gets a result object from Seek and judges success with
    ''' is_Success("SEEK"). On failure it returns the text from Show_Info.
    ''' </summary>
    Private Function Check_Yl_Have_By_Order(ByVal oYl_Pay As YLPay.YL_Pay, ByVal sOd As String) As String
        Dim oYL_Return As YLPay.YL_Return = Nothing

        If oYl_Pay Is Nothing Then
            ShowFormFix("银联支付", "您所在的门店没有开通【银联支付】功能！！", "", False)
            Return "ERR"
        End If

        ' Both AppId and AppKey must be non-empty. A single empty value returns ERR.
        If oYl_Pay.AppId = "" Or oYl_Pay.AppKey = "" Then
            ShowFormFix("银联支付", "您所在的门店【银联支付】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If

        RaiseEvent ShowVipForm("查询【银联支付】状态", "正在查询【银联支付】 状态...", "", False)
        oYL_Return = oYl_Pay.Seek("银行订单号", sOd)

        ' A Nothing result is reported as a server access error and returned as ERR, which the
        ' caller shows as a query failure.
        If oYL_Return Is Nothing Then
            RaiseEvent ShowVipForm("查询【银联支付】状态", "正在查询【银联支付】 状态...", "", True)
            ShowFormFix("银联支付", "查询出现错误!服务器访问出错", "", False)
            Return "ERR"
        End If

        RaiseEvent ShowVipForm("查询【银联支付】状态", "正在查询【银联支付】 状态...", "", True)

        If oYL_Return.is_Success("SEEK") = False Then
            Return oYL_Return.Show_Info()
        End If

        Return "Have"
    End Function

    Private Function Check_TL_Have_By_Order(ByVal oTLP As TonLinkPay.TonLink_Pay, ByVal sOd As String) As String
        Dim sRet As String = ""

        If oTLP Is Nothing Then
            ShowFormFix("通联支付", "您所在的门店没有开通【通联支付】功能！！", "", False)
            Return "ERR"
        End If

        ' Both appid and cusid are required before the query.
        If oTLP.appid = "" Or oTLP.cusid = "" Then
            ShowFormFix("通联支付", "您所在的门店【通联支付】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If

        RaiseEvent ShowVipForm("查询【通联支付】状态", "正在查询【通联支付】 状态...", "", False)

        ' Here the order number is passed straight to Seek_Pay_Err instead of being set on the
        ' object first.
        sRet = oTLP.Seek_Pay_Err(sOd, False)
        RaiseEvent ShowVipForm("查询【通联支付】状态", "正在查询【通联支付】 状态...", "", True)

        If sRet <> "OK" Then Return sRet

        Return "Have"
    End Function

#End Region

    ''' <summary>
    ''' Undoes a price or quantity change on one sale line when its discount state is removed. The
    ''' line amount always returns to MState.oldJe, and the other fields are restored according to
    ''' the state Id.
    ''' </summary>
    Private Sub ReSetDelState(ByVal oXs As XsItemInfo, ByVal MState As M_SaleStateItem)
        oXs.Xs.xsje.value = MState.oldJe
        Select Case MState.Id
            ' For these price-override states the unit price goes back to the line's lsj value
            ' from Sc0.
            Case XsItemState.DPZDPFJ
                oXs.Xs.xsdj.value = oXs.Sc0.lsj.value
            Case XsItemState.DPZDJG, XsItemState.flash_Vou
                oXs.Xs.xsdj.value = oXs.Sc0.lsj.value
            Case XsItemState.cstTime
                oXs.Xs.xsdj.value = oXs.Sc0.lsj.value
            Case XsItemState.DPZDJECHGXSSL
                ' The used quantity is moved from the new count back to the old one before xssl is
                ' restored. For example, with newSl 3 and oldSl 2, 3 is removed from the item's
                ' usage and 2 is added back.
                DelUseSl(oXs.Xs.spno.value, MState.newSl)
                AddUseSl(oXs.Xs.spno.value, MState.oldSl)
                oXs.Xs.xssl.value = MState.oldSl
            ' For DPZDJE only the amount restored above changes; price and quantity are left as
            ' they are.
            Case XsItemState.DPZDJE
        End Select

    End Sub

End Class
