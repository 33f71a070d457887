Imports System.Text
Imports smartOneLight
Imports System.Windows.Forms
Imports ParaInfoClass
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports seaPosTableInfo
Imports System.Xml.Serialization
Imports China_UMS
Imports MicrocodeShared
Imports System.Data.OleDb
Imports Seapos_WEB_Api_Class
Imports seaPosTableInfo.SalesOrder
Imports System.Drawing
Imports System.Security.Cryptography
Imports JsonClass
Imports MiYa_Pay
Imports TonLinkPay
Imports DbFactory
Imports WanJiKA_Class
Imports AliPayClass
Imports QQPayClass
Imports WeiXinPayClass
Imports VipTableInfo
Imports ProcInfoClass
Imports IAccSqliteInterFace
Imports WFT_Class
Imports Alipay_Class_V2
Imports YLPay
Imports ICCard_APP
Imports CMB_Pay
Imports System.Speech
Partial Public Class XsSetInfo
    Implements IDisposable

#Region "产品线"

    ''' <summary>
    ''' The sign of nXsJe picks the operation: above zero pays, below zero refunds, and zero reaches
    ''' the final Return with the invalid-amount text. It returns "OK" only on success; every other
    ''' return value is an error text that has already been shown with ShowFormFix. sText and
    ''' sOld_od are never touched here.
    ''' </summary>
    Private Function YL_Face_Pay(ByVal sOrder_Id As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oYL_Face_Return As Object, ByRef sOld_od As String) As String
        Dim Err As String
        ' Default result, returned only when nXsJe is exactly zero and no earlier check fails.
        Err = "支付错误,金额无效!"
        ' The feature switch is checked before any port setting is read, so a disabled terminal
        ' never opens the serial port.
        If isTrue(XsUse.Para.FacePay_use.Value) = False Then
            ShowFormFix("银联刷脸支付", "没有开启银联刷脸支付,请到参数设置中开启!", "", False)
            Return "没有开启银联刷脸支付,请到参数设置中开启!"
        End If

        Dim sCom As String = ""
        Dim nBaudRate As Integer = 9600
        Dim nTimeOut As Integer = 90
        Dim sMerchant_no As String = ""

        sCom = XsUse.Para.FacePay_Com.Value.ToLower

        ' Val turns a blank or non-numeric field into 0, which the baud-rate check below then
        ' rejects.
        nBaudRate = Val(smartOneLight.StringHelper.Getstring(XsUse.Para.Facepay_BaudRate.Value, 1, ",", "9600"))
        ' A missing or non-numeric timeout also becomes 0 through Val, so it fails the check
        ' below; only values of 21 seconds or more are accepted.
        nTimeOut = Val(XsUse.Para.Facepay_timeout.Value)
        If nTimeOut <= 20 Then
            ShowFormFix("银联刷脸支付", "超时时间设置有错,请不要设置为20秒以下!", "", False)
            Return "超时时间设置有错,请不要设置为20秒以下!"
        End If

        ' The port name is lower-cased before this check, so the check only catches a blank or
        ' all-space setting.
        If sCom.Trim = "" Then
            ShowFormFix("银联刷脸支付", "端口设置错误!", "", False)
            Return "端口设置错误!"
        End If
        If nBaudRate <= 0 Then
            ShowFormFix("银联刷脸支付", "波特率设置错误!", "", False)
            Return "波特率设置错误!"
        End If

        If nXsJe > 0 Then
            Dim oPay As New YL_Face_Pay.YL_Face_Pay()
            ' The terminal response is handed back through oYL_Face_Return before it is checked,
            ' so the caller also receives rejected responses and can read their codes.
            Dim oReturn As YL_Face_Pay.YL_Face_Pay_Return_Class = oPay.Pay(sCom, nBaudRate, XsUse.Sc, nXsJe, nTimeOut)
            oYL_Face_Return = oReturn
            If oReturn Is Nothing Then
                Err = "Pad调用失败!可能硬件发生故障!"
                ShowFormFix("银联刷脸支付", Err, "", False)
                Return Err
            End If
            ' Success needs both the outer code "0" and the UnionPay response code "00". For
            ' example, code "0" with RspCd "51" is still reported as an error, and the message
            ' includes RspDesc and both codes.
            If oReturn.param.code <> "0" Or oReturn.param.unionpayAppData.RspCd <> "00" Then
                Err = "支付错误:" & oReturn.param.unionpayAppData.RspDesc & "(code=" & oReturn.param.code & " RspCd=" & oReturn.param.unionpayAppData.RspCd & ")"
                ShowFormFix("银联刷脸支付", Err, "", False)
                Return Err
            End If
            Return "OK"
        ElseIf nXsJe < 0 Then
            Dim oPay As New YL_Face_Pay.YL_Face_Pay()
            ' The refund passes the original order id and the negative amount unchanged. The
            ' WeChat refund path below negates its amount instead.
            Dim oReturn As YL_Face_Pay.YL_Face_Pay_Return_Class = oPay.Refund(sCom, nBaudRate, sOrder_Id, XsUse.Sc, nXsJe, nTimeOut)
            oYL_Face_Return = oReturn
            If oReturn Is Nothing Then
                Err = "Pad调用失败!可能硬件发生故障!"
                ShowFormFix("银联刷脸支付", Err, "", False)
                Return Err
            End If

            If oReturn.param.code <> "0" Or oReturn.param.unionpayAppData.RspCd <> "00" Then
                Err = "退款错误:" & oReturn.param.unionpayAppData.RspDesc & "(code=" & oReturn.param.code & " RspCd=" & oReturn.param.unionpayAppData.RspCd & ")"
                ShowFormFix("银联刷脸支付", Err, "", False)
                Return Err
            End If
            Return "OK"
        End If


        ' Only reached when nXsJe = 0.
        Return Err


    End Function

    ''' <summary>
    ''' Works like YL_Face_Pay on the same serial settings and feature switch. sPay_Id chooses the
    ''' terminal function: "SD_YL_CARD_PAY" uses the card calls, and any other value uses the
    ''' barcode-scan calls, for both pay and refund.
    ''' </summary>
    Private Function YL_Face_Barcode_Pay(ByVal sPay_Id As String, ByVal sOrder_Id As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oYL_Face_Return As Object, ByRef sOld_od As String) As String
        Dim Err As String
        Err = "支付错误,金额无效!"
        If isTrue(XsUse.Para.FacePay_use.Value) = False Then
            ShowFormFix("山东银联设备支付", "没有开启银联刷脸支付,请到参数设置中开启!", "", False)
            Return "没有开启银联刷脸支付,请到参数设置中开启!"
        End If

        Dim sCom As String = ""
        Dim nBaudRate As Integer = 9600
        Dim nTimeOut As Integer = 90
        Dim sMerchant_no As String = ""

        sCom = XsUse.Para.FacePay_Com.Value.ToLower

        nBaudRate = Val(smartOneLight.StringHelper.Getstring(XsUse.Para.Facepay_BaudRate.Value, 1, ",", "9600"))
        nTimeOut = Val(XsUse.Para.Facepay_timeout.Value)
        If nTimeOut <= 20 Then
            ShowFormFix("银联刷脸支付", "超时时间设置有错,请不要设置为20秒以下!", "", False)
            Return "超时时间设置有错,请不要设置为20秒以下!"
        End If

        If sCom.Trim = "" Then
            ShowFormFix("银联刷脸支付", "端口设置错误!", "", False)
            Return "端口设置错误!"
        End If
        If nBaudRate <= 0 Then
            ShowFormFix("银联刷脸支付", "波特率设置错误!", "", False)
            Return "波特率设置错误!"
        End If

        If nXsJe > 0 Then
            Dim oPay As New YL_Face_Pay.YL_Face_Pay()
            Dim oReturn As YL_Face_Pay.YL_Face_Pay_Return_Class = Nothing
            If sPay_Id = "SD_YL_CARD_PAY" Then
                oReturn = oPay.Pay_Card(sCom, nBaudRate, XsUse.Sc, nXsJe, nTimeOut)
            Else
                oReturn = oPay.Pay_Sacn_Barcode(sCom, nBaudRate, XsUse.Sc, nXsJe, nTimeOut)
            End If
            oYL_Face_Return = oReturn
            If oReturn Is Nothing Then
                Err = "Pad调用失败!可能硬件发生故障!"
                ShowFormFix("山东银联支付", Err, "", False)
                Return Err
            End If

            ' Uses the same success rule as the face payment: code "0" and RspCd "00" are both
            ' required.
            If oReturn.param.code <> "0" Or oReturn.param.unionpayAppData.RspCd <> "00" Then
                Err = "支付错误:" & oReturn.param.unionpayAppData.RspDesc & "(code=" & oReturn.param.code & " RspCd=" & oReturn.param.unionpayAppData.RspCd & ")"
                ShowFormFix("山东银联支付", Err, "", False)
                Return Err
            End If
            Return "OK"
        ElseIf nXsJe < 0 Then
            sOrder_Id = "自己输入吧"
            Dim oPay As New YL_Face_Pay.YL_Face_Pay()
            Dim oReturn As YL_Face_Pay.YL_Face_Pay_Return_Class = Nothing
            If sPay_Id = "SD_YL_CARD_PAY" Then
                oReturn = oPay.Refund_Card(sCom, nBaudRate, sOrder_Id, XsUse.Sc, nXsJe, nTimeOut)
            Else

                oReturn = oPay.Refund_Barcode(sCom, nBaudRate, sOrder_Id, XsUse.Sc, nXsJe, nTimeOut)
            End If
            oYL_Face_Return = oReturn
            If oReturn Is Nothing Then
                Err = "Pad调用失败!可能硬件发生故障!"
                ShowFormFix("山东银联支付", Err, "", False)
                Return Err
            End If

            If oReturn.param.code <> "0" Or oReturn.param.unionpayAppData.RspCd <> "00" Then
                Err = "退款错误:" & oReturn.param.unionpayAppData.RspDesc & "(code=" & oReturn.param.code & " RspCd=" & oReturn.param.unionpayAppData.RspCd & ")"
                ShowFormFix("山东银联支付", Err, "", False)
                Return Err
            End If
            Return "OK"
        End If
        Return Err
    End Function

    ''' <summary>
    ''' Routes a WeChat payment to the first channel that claims it: TonLink first, then WFT, and
    ''' only then the direct WeChat merchant API. The order of these checks decides which provider
    ''' handles a store set up for more than one.
    ''' </summary>
    Private Function WeiXinPay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oWeiXinReturn As Object, ByRef sOld_od As String) As String
        Dim n As String = ""

        If check_is_TonLink("WeiXinPay", sText) = True Then
            n = ""
            n = Tonlink_Pay_GM(sGmId, nXsJe, sText, oWeiXinReturn, sOld_od)
            Return n
        End If


        If check_is_WFT("WeiXinPay", sText) = True Then
            n = ""
            ' In the WFT branch any amount that is not positive, zero included, goes to
            ' WFT_Refund.
            If nXsJe > 0 Then
                n = WFT_Pay("WeiXinPay", sGmId, nXsJe, sText, oWeiXinReturn)
            Else
                n = WFT_Refund(nXsJe, oWeiXinReturn)
            End If
            Return n
        End If


        Dim o As WeiXin_Order_Pay = Nothing

        ' A Nothing result means the store has no WeChat Pay configuration. A configuration with a
        ' blank appid, mch_id or key is rejected as well, and both cases return "ERR".
        o = MakeWeiXinPay_Partner_Key()
        If o Is Nothing Then
            '报错了
            ShowFormFix("微信支付", "您所在的门店没有开通【微信支付】功能！！", "", False)
            Return "ERR"
        End If

        If o.config.appid.Trim = "" Or o.config.mch_id.Trim = "" Or o.config.key.Trim = "" Then
            ShowFormFix("微信支付", "您所在的门店【微信支付】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If


        If nXsJe > 0 Then

            ' When the payment is not "OK", the result is replaced by whatever Seek_Pay_Err
            ' returns, and a blank answer becomes a network-error text. If that follow-up returns
            ' "OK", it is passed back as success and no failure message is shown.
            Dim ret = startWeiXinPay(sGmId, nXsJe, o, oWeiXinReturn, sText, sOld_od)
            n = ret
            If n <> "OK" Then
                n = o.Seek_Pay_Err("")
                If n.Trim = "" Then n = "网络错误,微信结账失败"
                If n <> "OK" Then
                    ShowFormFix("微信支付", "【微信支付】本次支付失败!", "", False)
                End If
                Return n
            End If
        End If

        ' The refund routine expects a positive amount, so the sign is flipped here. For example,
        ' -12.50 is sent as 12.50. On this direct path a zero amount falls through and returns an
        ' empty string.
        If nXsJe < 0 Then
            n = startWeiXinRefund(0 - nXsJe, o, oWeiXinReturn)
        End If

        Return n

    End Function

    ''' <summary>
    ''' Fills the refund request, asks the cashier to scan the refund code, looks up the original
    ''' order, checks that it can be refunded, copies its total and posts the refund. nXsJe arrives
    ''' positive, and oWeiXinReturn is set only when no exception occurs.
    ''' </summary>
    Private Function startWeiXinRefund(ByVal nXsJe As Decimal, ByVal oWxPay As WeiXin_Order_Pay, ByRef oWeiXinReturn As WeiXin_ReturnCode_Pay) As String

        Dim sResult As String = ""
        Dim sAbz As String = ""
        sAbz = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "订单号区分标记", "")

        oWxPay.config.Abz = sAbz
        ' Builds the order body from the first sale line, so XsItems must hold at least one item.
        oWxPay.orderInfo.body = XsItems(0).Xs.longmc.value + "等" + get_XsItem_3Pay_Items_Count() + "种商品:" + XsUse.Sc + "店"
        oWxPay.config.device_info = XsUse.Sc & "店" & XsUse.Jqh & "收款机" & XsUse.Sky & "收款员"

        ' Converts yuan to fen. For example, 12.34 becomes 1234. Convert.ToInt32 rounds a half-fen
        ' to the even neighbour.
        oWxPay.refundInfo.refund_fee = Convert.ToInt32(nXsJe * 100)
        oWxPay.orderInfo.spbill_create_ip = NetTools.getLocalIp

        oWxPay.make_out_refund_no("")

        Dim sGmId As String = ""
        Dim ifrm As New WeiXinPayClass.frm_Get_Dynamic_Id
        With ifrm
            ' The dialog runs in refund mode and shows the amount negated back to a negative
            ' figure.
            .ShowMode = WeiXinTools.E_Get_Id_Mode.退货
            .Je = 0 - nXsJe
            .ShowDialog()
            sGmId = .sDynamic_Id
        End With

        ' An empty id means nothing was scanned, for example because the dialog was closed.
        If sGmId = "" Then
            WeiXinTools.showMessage("没有扫描退货码!", WeiXinPayClass.frm_Message.Message_Icon.不存在, "系统提示", ContentAlignment.MiddleCenter)
            Return "ERR:没有扫描退货码!"
        End If

        ' The scanned value is used as out_trade_no for both the order lookup and the refund, so
        ' it must be the original payment's out_trade_no.
        oWxPay.refundInfo.out_trade_no = sGmId
        oWxPay.orderInfo.out_trade_no = sGmId

        RaiseEvent ShowVipForm("结账", "正在进行微信退货....", "", False)
        Dim oWXOrderInfo As WeiXin_ReturnCode_Pay = Nothing
        Try
            RaiseEvent ShowVipForm("结账", "正在查询原订单....", "", False)
            oWXOrderInfo = oWxPay.Get_WeiXinOrder_Info
            If oWXOrderInfo Is Nothing = True Then
                WeiXinTools.showMessage("查询原订单失败!", WeiXinPayClass.frm_Message.Message_Icon.叉叉, "系统提示", ContentAlignment.MiddleCenter)
                Return "ERR:查询原订单失败!"
            End If

            ' The original order must pass is_RefundSuccess with "OK". Any other text is shown and
            ' returned as the error.
            Dim sWrong As String = oWXOrderInfo.is_RefundSuccess

            If sWrong <> "OK" Then
                WeiXinTools.showMessage(sWrong, WeiXinPayClass.frm_Message.Message_Icon.叉叉, "系统提示", ContentAlignment.MiddleCenter)
                Return sWrong
            End If

            ' The refund total comes from the queried original order, while refund_fee was taken
            ' from this sale above.
            oWxPay.refundInfo.total_fee = oWXOrderInfo.total_fee
            RaiseEvent ShowVipForm("结账", "正在进行微信退货....", "", False)
            sResult = oWxPay.PostWeiXin_refund(True, False)

        Catch ex As Exception
            smartOneLight.Tools.ShowErr(ex, "")
            Return "ERR"
        Finally
            ' The Finally block also runs for the early Returns inside the Try, so the progress
            ' display is always closed with True.
            RaiseEvent ShowVipForm("结账", "正在进行微信结账....", "", True)
        End Try
        oWeiXinReturn = oWxPay.oReturn_Pay

        If sResult = "OK" Then
            Return "OK"
        Else
            WeiXinTools.showMessage(sResult, WeiXinPayClass.frm_Message.Message_Icon.叉叉, "系统提示", ContentAlignment.MiddleCenter)
            Return sResult
        End If

    End Function

    ''' <summary>
    ''' Builds the WeChat receipt detail list, capped at a configurable number of lines (1 to 50).
    ''' It keeps slots for a catch-all "其他商品" line and a discount line. Example: 52 items with a
    ''' paid amount below the list total leaves 48 itemized lines, one catch-all line and one
    ''' discount line, for 50 in all. Exactly 50 items with a discount gives the same split.
    ''' </summary>
    Private Function getNowSaleWeiXinist_V3() As List(Of WeiXin_YH_goods_detail_Info)
        Dim oList As List(Of WeiXin_YH_goods_detail_Info) = New List(Of WeiXin_YH_goods_detail_Info)
        Dim ox As WeiXin_YH_goods_detail_Info = Nothing

        Dim n As Integer = 1
        Dim nMax As Integer = 50

        Dim nTotalJe As Decimal = 0
        Dim nFactJe As Decimal = 0
        Dim nFactSl As Decimal = 0
        Dim nTotalYh As Decimal = 0
        Dim bYh As Boolean = False
        Dim bAddOther As Boolean = False
        Dim nItemCount As Integer = 0


        Dim sMax As String = ""
        ' A zero, negative, non-numeric or over-50 setting falls back to 50.
        sMax = Val(RIni(XsUse.Para.WcfParaSetupFile, "微信支付", "电子小票明细个数", "50"))
        If sMax <= 0 Or sMax > 50 Then
            sMax = 50
        End If
        nMax = Val(sMax)

        ' nFactJe is the amount actually charged. nTotalJe below is the list value, the sum of lsj
        ' × xssl over all lines; a difference between the two triggers the discount line.
        nFactJe = Hjje(HjMode.XS)

        For Each oXsItem_MX As XsItemInfo In Me.XsItems
            nFactSl = Val(oXsItem_MX.Xs.xssl.value.ToString)
            nTotalJe += Val(oXsItem_MX.Xs.lsj.value.ToString) * nFactSl
            nItemCount += 1
        Next
        If nItemCount > nMax Then
            nMax -= 1
            bAddOther = True
        End If
        If nItemCount = nMax And nTotalJe <> nFactJe Then
            nMax -= 1
            bAddOther = True
        End If

        If nTotalJe <> nFactJe Then
            bYh = True
            nMax -= 1
        End If

        n = 1
        nTotalYh = 0
        ' Sums the list value of the first nMax items only, the same items the next loop itemizes,
        ' so the catch-all line can carry the rest.
        For Each oXsItem_MX As XsItemInfo In Me.XsItems
            nFactSl = Val(oXsItem_MX.Xs.xssl.value.ToString)
            nTotalYh += Val(oXsItem_MX.Xs.lsj.value.ToString) * nFactSl
            If n >= nMax Then Exit For
            n += 1
        Next

        n = 1
        For Each oXsItem_MX As XsItemInfo In Me.XsItems
            If n <= nMax Then
                ox = New WeiXin_YH_goods_detail_Info
                ' Lines with a blank or placeholder barcode are identified by the product number
                ' spno instead.
                If oXsItem_MX.Xs.tm.value.ToString.Trim = "" Or oXsItem_MX.Xs.tm.value.ToString.Trim = "-" _
                    Or oXsItem_MX.Xs.tm.value.ToString.Trim = "无" Or oXsItem_MX.Xs.tm.value.ToString.Trim = "(无)" Then
                    ox.goods_id = oXsItem_MX.Xs.spno.value
                Else
                    ox.goods_id = oXsItem_MX.Xs.tm.value
                End If
                ox.goods_name = oXsItem_MX.Xs.longmc.value

                ox.goods_name = replaceWeb(ox.goods_name)

                ' The price is sent in fen (lsj × 100). Any line with a non-zero zkje is tagged
                ' "(促)" in its name.
                ox.price = Val(oXsItem_MX.Xs.lsj.value.ToString) * 100

                nFactSl = Val(oXsItem_MX.Xs.xssl.value.ToString)

                ox.quantity = nFactSl
                If oXsItem_MX.Xs.zkje.value <> 0 Then
                    ox.goods_name += "(促)"
                End If
                n += 1
                oList.Add(ox)
            Else
                Exit For
            End If
        Next

        '添加一个其他商品优惠
        If bAddOther = True Then
            ox = New WeiXin_YH_goods_detail_Info
            ox.goods_name = "其他商品"
            ' Carries the list value of every item beyond the itemized ones. For example, with a
            ' list total of 500 and 480 already itemized, the price is 2000 (fen).
            ox.price = (nTotalJe - nTotalYh) * 100
            ox.quantity = 1
            oList.Add(ox)
        End If
        If bYh = True Then
            ox = New WeiXin_YH_goods_detail_Info
            ' The name carries charged minus list value, so a discount reads as a negative figure,
            ' such as -5 when 100 was charged against a list value of 105. The line's price is 0.
            ox.goods_name = "已优惠:" & (nFactJe - nTotalJe).ToString
            ox.price = 0
            ox.quantity = 1
            oList.Add(ox)
        End If

        Return oList
    End Function

    ''' <summary>
    ''' Counts only lines whose spno is numeric and returns the count as text, for use in the order
    ''' body.
    ''' </summary>
    Private Function get_XsItem_3Pay_Items_Count() As String
        Dim n As Integer = 0
        For Each oXsItem_MX As XsItemInfo In Me.XsItems
            If IsNumeric(oXsItem_MX.Xs.spno.value) = False Then
            Else
                n += 1
            End If
        Next
        Return n.ToString
    End Function

    ''' <summary>
    ''' 如果支付的是[会员充值],商品描述为 "【sInfo】(门店号店)"
    ''' </summary>
    ''' <param name="sInfo">可以输入【会员充值】,在调用之前对sText赋值就可</param>
    Private Function startWeiXinPay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByVal oWxPay As WeiXin_Order_Pay, ByRef oWeiXinReturn As WeiXin_ReturnCode_Pay, ByVal sInfo As String, ByRef sOld_od As String) As String

        ' Builds and posts a WeChat payment: it reads ini settings, fills the order detail from
        ' getNowSaleWeiXinist_V3, sets the body, applies key=value overrides, then posts. "OK"
        ' returns at once, "等待确认" is resolved through frm_wait_Pay, and any other result is shown
        ' and returned.
        Dim sResult As String = ""
        Dim sMsg As String = ""
        Dim sPartner As String = ""
        Dim sAbz As String = ""
        sPartner = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "WeiXin_Class_Tag", "goods_tag=huabei")
        Dim sShowMode As String = ""
        sShowMode = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "单品打通小票", "默认小票123")

        sAbz = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "订单号区分标记", "")

        Dim sVersion As String = ""
        sVersion = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "优惠版本号", "1.0")

        Dim sItemName As String = ""
        Dim sItemValue As String = ""
        Dim sReturnValue As String = ""
        If sVersion = "" Then sVersion = "1.0"
        Dim oList As List(Of WeiXin_YH_goods_detail_Info) = Nothing

        oList = getNowSaleWeiXinist_V3()

        oWxPay.config.Abz = sAbz

        oWxPay.orderInfo.auth_code = sGmId
        ' goods_tag starts as "huabei" and can be replaced by the WeiXin_Class_Tag overrides
        ' below.
        oWxPay.orderInfo.goods_tag = "huabei"
        oWxPay.config.version = sVersion
        ' The receipt detail is formatted according to the ini display mode, the total in fen and
        ' the built item list.
        oWxPay.orderInfo.detail = WeiXinTools.get_WeiXin_Goods_Para(sShowMode, Convert.ToInt32(nXsJe * 100), oList)
        If sInfo.Contains("会员充值") Then
            oWxPay.orderInfo.body = "【" & sInfo & "】" & "(" & XsUse.Sc & "店)"
        Else
            oWxPay.orderInfo.body = XsItems(0).Xs.longmc.value + "等" + Me.get_XsItem_3Pay_Items_Count() + "种商品:" + XsUse.Sc + "店"
        End If
        Dim sKey1 As String = ""
        Dim sValue1 As String = ""
        ' Each comma-separated key=value entry is matched without regard to case. Only goods_tag
        ' and body are recognized, and later entries win. A body override replaces both the
        ' member-recharge body and the item body.
        For Each item As String In sPartner.Split(","c)
            GetPv(item, sKey1, sValue1, "=")
            Select Case UCase(sKey1)
                Case UCase("goods_tag")
                    oWxPay.orderInfo.goods_tag = sValue1
                Case UCase("body")
                    oWxPay.orderInfo.body = sValue1
            End Select
        Next

        Dim sIP As String = ""
        oWxPay.config.device_info = XsUse.Sc & "店" & XsUse.Jqh & "收款机" & XsUse.Sky & "收款员"

        ' Converts yuan to fen, as in the refund: 99.99 becomes 9999.
        oWxPay.orderInfo.total_fee = Convert.ToInt32(nXsJe * 100)
        sIP = NetTools.getLocalIp
        If sIP = "" Then
            sIP = "127.0.0.1"
        End If
        oWxPay.orderInfo.spbill_create_ip = sIP

        oWxPay.Make_out_trade_no("")
        oWxPay.make_out_refund_no("")
        ' The trade number is handed back before posting, so the caller has it even when the post
        ' fails or throws.
        sOld_od = oWxPay.orderInfo.out_trade_no
        RaiseEvent ShowVipForm("结账", "正在进行微信结账....", "", False)
        Try
            sResult = oWxPay.PostWeiXin_Pay(sGmId)
        Catch ex As Exception
            smartOneLight.Tools.ShowErr(ex, "")
            Return "ERR"
        Finally
            RaiseEvent ShowVipForm("结账", "正在进行微信结账....", "", True)
        End Try
        oWeiXinReturn = oWxPay.oReturn_Pay

        If sResult = "OK" Then
            WeiXin_Show_Pay_Over(oWxPay.oReturn_Pay)
            Return "OK"
        ElseIf sResult = "等待确认" Then
            Dim wait As New WeiXinPayClass.frm_wait_Pay
            wait.WOP = oWxPay
            wait.ShowDialog()
            Dim st As String = wait.sReturn
            If st = "OK" Then
                oWeiXinReturn = oWxPay.oReturn_Pay
                WeiXin_Show_Pay_Over(oWxPay.oReturn_Pay)
                Return "OK"
            Else
                WeiXinTools.showMessage(st, WeiXinPayClass.frm_Message.Message_Icon.叉叉, "系统提示", ContentAlignment.MiddleCenter)
                Return st
            End If
        Else
            WeiXinTools.showMessage(sResult, WeiXinPayClass.frm_Message.Message_Icon.叉叉, "系统提示", ContentAlignment.MiddleCenter)
            Return sResult
        End If

    End Function

    ''' <summary>
    ''' Posts an optional payment notification. It is sent only when "启用模板消息" is Y (in any case) and
    ''' a notification address is configured. The sign is MD5(MD5(sub_openid) &amp; out_trade_no
    ''' &amp; amount), and the same amount text is used in the money field so the two match.
    ''' </summary>
    Private Sub WeiXin_Show_Pay_Over(ByVal oReturn As WeiXin_ReturnCode_Pay)
        Dim sQDMBXX As String = ""
        Dim sUrl As String = "https://wx.paynotice.example/wxzf_bszf/zf_member_kh/kh_xx/kh.php"
        Dim sResult As String = ""
        Dim sData As String = ""
        Dim key_YHQ As String = ""


        sQDMBXX = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "启用模板消息", "N")
        If UCase(sQDMBXX) <> "Y" Then
            Exit Sub
        End If

        sUrl = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "模板消息调用地址", "")
        If sUrl = "" Then
            Exit Sub
        End If

        ' The amount is total_fee divided by 100, that is, fen back to yuan.
        key_YHQ = WeiXinTools.getMD5(WeiXinTools.getMD5(oReturn.sub_openid) & oReturn.out_trade_no & (oReturn.total_fee / 100).ToString)


        ' The body is built as key=value pairs joined by "&", in the order order, money, mch_id,
        ' openId, sign.
        sData = sData & "order" & "=" & oReturn.out_trade_no & "&"


        sData = sData & "money" & "=" & (oReturn.total_fee / 100).ToString & "&"
        sData = sData & "mch_id" & "=" & oReturn.mch_id & "&"
        sData = sData & "openId" & "=" & oReturn.sub_openid & "&"

        sData = sData & "sign" & "=" & key_YHQ

        Try
            ' Any exception is only logged and the response is not read, so the notification never
            ' changes the payment result.
            sResult = WeiXinTools.PostUrlData(sUrl, sData, False, 20000, False)
        Catch ex As Exception
            smartOneLight.Tools.WriteError(ex, "")
        End Try
        Exit Sub

    End Sub

#End Region

End Class
