Imports VipTableInfo
Imports seaPosTableInfo
Imports GetWcfDataSet.XsWcfDataSet
Imports AliPayClass
Imports QQPayClass
Imports WeiXinPayClass
Imports WanJiKA_Class
Imports Alipay_Class_V2
Imports China_UMS
Imports YL_Face_Pay
Imports YLPay
Imports CMB_Pay
Imports TonLinkPay
Imports WFT_Class
Imports smartOneLight
Partial Public Class XsSetInfo
    Implements System.IDisposable



    '设置付款信息，还可以处理重复,(sId,付款id)，(sMs,付款描述)，(sJe，金额),(dRepeat 是否重复，如果true 同名字不修改金额，主要是用于兼容付款对话,顺序不能玩)
    Private Sub SetXsFkXx(ByVal sId As String, ByVal sMs As String, ByVal sJe As String, ByVal dRepeat As Boolean, ByVal sMode As String, ByVal oVip As XsCardItemInfo, ByVal oObj As Object)
        ' With dRepeat False, an ID that already exists (compared case-insensitively) replaces
        ' that line's amount, and no new line is added; with dRepeat True a new line is always
        ' appended.
        If dRepeat = False Then
            For Each oTemp In XsFkItems
                If UCase(oTemp.Xsfk.fkid.value) = UCase(sId) Then
                    ' A zero amount leaves the existing line untouched and adds nothing, so a
                    ' duplicate ID with amount 0 is silently ignored.
                    If Val(sJe) = 0.0 Then Return
                    oTemp.Xsfk.fkje.value = Val(sJe)
                    RaiseEvent EFkFsChange(oTemp)
                    Return
                End If
            Next
        End If


        Dim fk As New seaPosTableInfo.xsfkInfo()
        Dim fkitem As New XsfkItemInfo()
        Dim sFkMs As String = ""
        ' XsFkBeginChange and XsFkEndChange bracket the building and adding of the new line; the
        ' early returns above happen before this call, so they never open a change they do not
        ' close.
        XsFkBeginChange(sMode)
        '2020-04-13,银联两个过渡性付款ID，统一为YLPAY付款ID，方便统一查找，统一使用
        If sId = "SD_YL_PAY" Or sId = "SD_YL_CARD_PAY" Then
            fk.fkid.value = "YLPAY"
        Else
            fk.fkid.value = sId
        End If

        fk.fkfs.value = sMs
        fk.fkje.value = Val(sJe)
        ' sMs must hold at least three "|" parts here. For example, "A1|50|Coupon" gives fkid
        ' "V:A1", fkfs "Coupon", otherj3 50 and fkxx "A1", while fkje still comes from sJe.
        If UCase(sId) = "VOU" Then
            sFkMs = sMs.Split("|"c)(2)
            fk.fkid.value = "V:" & sMs.Split("|"c)(0)
            fk.fkfs.value = sFkMs
            fk.otherj3.value = Val(sMs.Split("|"c)(1))
            fk.fkxx.value = sMs.Split("|"c)(0)
        End If
        ' Each block below tests the exact runtime type (subclasses do not match), so at most one
        ' runs. It copies the provider's identifiers into the line and mirrors them into XsUse
        ' with the "OD:", "TD:", "UD:" and "BD:" prefixes.
        If oObj IsNot Nothing Then
            '支付宝快捷，和银联刷卡支付过后关联信息的保存

            If oObj.GetType Is GetType(YL_Face_Pay_Return_Class) Then
                ' For the two SD_ IDs, the voucher number PayVchrCd fills both trade numbers; for
                ' any other ID, OrderId and QueryId are used instead.
                If sId = "SD_YL_PAY" Or sId = "SD_YL_CARD_PAY" Then
                    Dim oTemp As YL_Face_Pay_Return_Class = oObj
                    fk.out_trade_no.value = oTemp.param.unionpayAppData.PayVchrCd
                    fk.trade_no.value = oTemp.param.unionpayAppData.PayVchrCd
                    fk.payer.value = oTemp.param.unionpayAppData.CardHolder & " " & oTemp.param.unionpayAppData.CardEnd & " " & oTemp.param.unionpayAppData.RealAccNo
                    fk.backjeonlyid.value = oTemp.param.unionpayAppData.AcqNo & " " & oTemp.param.unionpayAppData.AcqNo & oTemp.param.unionpayAppData.AcqNm
                    XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                    XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                    XsUse.AliPay_UD = "UD:" + fk.payer.value
                    XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
                Else
                    Dim oTemp As YL_Face_Pay_Return_Class = oObj
                    fk.out_trade_no.value = oTemp.param.unionpayAppData.OrderId
                    fk.trade_no.value = oTemp.param.unionpayAppData.QueryId
                    fk.payer.value = oTemp.param.unionpayAppData.CardHolder & " " & oTemp.param.unionpayAppData.CardEnd & " " & oTemp.param.unionpayAppData.RealAccNo
                    fk.backjeonlyid.value = oTemp.param.unionpayAppData.AcqNo & " " & oTemp.param.unionpayAppData.AcqNo & oTemp.param.unionpayAppData.AcqNm
                    XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                    XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                    XsUse.AliPay_UD = "UD:" + fk.payer.value
                    XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
                End If
            End If


            If oObj.GetType Is GetType(MiYa_Pay.MiYa_strOut_Para) Then
                ' Unlike the other providers, this result also overrides fkid and fkfs, so the
                ' provider's pay mode key, not sId, becomes the stored payment ID.
                fk.fkid.value = CType(oObj, MiYa_Pay.MiYa_strOut_Para).pay_Mode_Key.Trim
                fk.fkfs.value = CType(oObj, MiYa_Pay.MiYa_strOut_Para).pay_Mode_ms.Trim
                fk.out_trade_no.value = CType(oObj, MiYa_Pay.MiYa_strOut_Para).order_id.Trim
                fk.trade_no.value = CType(oObj, MiYa_Pay.MiYa_strOut_Para).order_id.Trim
                fk.payer.value = CType(oObj, MiYa_Pay.MiYa_strOut_Para).user_Id.Trim
                fk.backjeonlyid.value = CType(oObj, MiYa_Pay.MiYa_strOut_Para).trans_id.Trim
                fk.paymode.value = CType(oObj, MiYa_Pay.MiYa_strOut_Para).pay_code.Trim
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                ' The UD value joins the pay mode and the user, for example "UD:" + pay_code + ":"
                ' + user_Id.
                XsUse.AliPay_UD = "UD:" + fk.paymode.value + ":" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If



            If oObj.GetType Is GetType(China_UMS.China_UMS_Response_Para) Then
                fk.out_trade_no.value = CType(oObj, China_UMS.China_UMS_Response_Para).Pz_Id
                fk.trade_no.value = CType(oObj, China_UMS.China_UMS_Response_Para).Pay_Ot
                fk.payer.value = CType(oObj, China_UMS.China_UMS_Response_Para).Card_Id
                fk.backjeonlyid.value = CType(oObj, China_UMS.China_UMS_Response_Para).Pay_date
                fk.paymode.value = CType(oObj, China_UMS.China_UMS_Response_Para).pay_type
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                ' The UD value has the same mode-then-payer form as the MiYa block above.
                XsUse.AliPay_UD = "UD:" + fk.paymode.value + ":" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If
            If oObj.GetType Is GetType(AliPayReturn) Then
                fk.out_trade_no.value = CType(oObj, AliPayReturn).Reaponse.out_trade_no
                fk.trade_no.value = CType(oObj, AliPayReturn).Reaponse.trade_no
                fk.payer.value = CType(oObj, AliPayReturn).Reaponse.buyer_user_id
                fk.backjeonlyid.value = CType(oObj, AliPayReturn)._BackJeOnlyid
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If


            If oObj.GetType Is GetType(Alipay_Return_V2) Then
                fk.out_trade_no.value = CType(oObj, Alipay_Return_V2).out_trad_no
                fk.trade_no.value = CType(oObj, Alipay_Return_V2).trade_no()
                fk.payer.value = CType(oObj, Alipay_Return_V2).payer()
                ' No separate reference is read from this result, so the payer is reused as
                ' backjeonlyid.
                fk.backjeonlyid.value = fk.payer.value
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If


            If oObj.GetType Is GetType(WeiXin_ReturnCode_Pay) Then
                Dim sOpenid As String = CType(oObj, WeiXin_ReturnCode_Pay).openid
                ' A non-empty sub_openid takes precedence over openid as the payer; if it is
                ' Nothing or empty, openid is kept.
                If Not CType(oObj, WeiXin_ReturnCode_Pay).sub_openid Is Nothing Then
                    If CType(oObj, WeiXin_ReturnCode_Pay).sub_openid <> "" Then
                        sOpenid = CType(oObj, WeiXin_ReturnCode_Pay).sub_openid
                    End If
                End If
                fk.out_trade_no.value = CType(oObj, WeiXin_ReturnCode_Pay).out_trade_no
                fk.trade_no.value = CType(oObj, WeiXin_ReturnCode_Pay).transaction_id
                fk.payer.value = sOpenid
                fk.backjeonlyid.value = CType(oObj, WeiXin_ReturnCode_Pay).out_trade_no
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If
            ' This block and the YL_Return block set no backjeonlyid and leave
            ' XsUse.AliPay_BackOnlyid as it was before.
            If oObj.GetType Is GetType(CMB_Seek_Return) Then
                fk.out_trade_no.value = CType(oObj, CMB_Seek_Return).body.merOrderNo
                fk.trade_no.value = CType(oObj, CMB_Seek_Return).body.cmbOrderNo
                fk.payer.value = "招行支付"
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
            End If
            If oObj.GetType Is GetType(YL_Return) Then
                fk.out_trade_no.value = CType(oObj, YL_Return).orderId
                fk.trade_no.value = CType(oObj, YL_Return).merchantOrderId
                fk.payer.value = "新银联支付"
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
            End If
            If oObj.GetType Is GetType(TonLink_Return) Then
                fk.out_trade_no.value = CType(oObj, TonLink_Return).trxid
                fk.trade_no.value = CType(oObj, TonLink_Return).reqsn
                fk.payer.value = CType(oObj, TonLink_Return).acct
                fk.backjeonlyid.value = CType(oObj, TonLink_Return).chnltrxid
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If
            If oObj.GetType Is GetType(WFT_Pay_Return) Then
                fk.out_trade_no.value = CType(oObj, WFT_Pay_Return).transaction_id
                fk.trade_no.value = CType(oObj, WFT_Pay_Return).out_transaction_id
                fk.payer.value = CType(oObj, WFT_Pay_Return).openid
                fk.backjeonlyid.value = CType(oObj, WFT_Pay_Return).out_trade_no
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If
            If oObj.GetType() Is GetType(QQ_ReturnCode_Pay) Then
                Dim sSp_billno As String = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).sp_billno
                Dim sout_trade_no As String = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).out_trade_no
                '如果是收款就是用下单的时候的单号为主，10位时间+ID,退款单是用
                If Val(sJe) >= 0 Then
                    If sSp_billno.Trim <> "" Then
                        fk.out_trade_no.value = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).sp_billno
                    Else
                        fk.out_trade_no.value = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).out_trade_no
                    End If
                Else
                    fk.out_trade_no.value = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).out_refund_no
                End If
                fk.trade_no.value = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).transaction_id
                ' The payer is built as bank_type, bank_billno and buyer_alias joined with dots.
                fk.payer.value = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).bank_type & "." & CType(oObj, QQPayClass.QQ_ReturnCode_Pay).bank_billno & "." & CType(oObj, QQPayClass.QQ_ReturnCode_Pay).buyer_alias
                fk.backjeonlyid.value = CType(oObj, QQPayClass.QQ_ReturnCode_Pay).out_trade_no
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If


            If oObj.GetType Is GetType(WanJiKA_Return) Then
                fk.out_trade_no.value = CType(oObj, WanJiKA_Return).Val.Paymentno
                fk.trade_no.value = CType(oObj, WanJiKA_Return).Val.Paymentno
                fk.payer.value = CType(oObj, WanJiKA_Return).Val.ConsumerId & " " & CType(oObj, WanJiKA_Return).Val.Consumername
                fk.backjeonlyid.value = CType(oObj, WanJiKA_Return).Val.Paymentno
                XsUse.AliPay_OD = "OD:" + fk.out_trade_no.value
                XsUse.AliPay_TD = "TD:" + fk.trade_no.value
                XsUse.AliPay_UD = "UD:" + fk.payer.value
                XsUse.AliPay_BackOnlyid = "BD:" + fk.backjeonlyid.value
            End If
        End If


        ' SetXsFkInfo runs before the line is wrapped and added, so handlers of XsFkItemAdded
        ' receive the record as it ends up.
        SetXsFkInfo(fk)
        fkitem.Xsfk = fk
        XsFkItems.Add(fkitem)
        RaiseEvent XsFkItemAdded(fkitem)
        XsFkEndChange(sMode)
    End Sub
    ''' <summary>
    ''' Sums fkje over all lines, so refund lines with negative amounts reduce the total; an empty
    ''' list gives 0.
    ''' </summary>
    Private Function GetFkje_Can_With_3Pay() As Decimal
        GetFkje_Can_With_3Pay = 0D
        For Each oTemp In XsFkItems
            GetFkje_Can_With_3Pay += oTemp.Xsfk.fkje.value
        Next
    End Function
    ''' <summary>
    ''' A positive amount runs a payment; zero or negative opens a dialog to choose cancel ("C") or
    ''' refund ("T"). The result is read from DHC_Pay.oUMS_result, and "OK" is returned only when
    ''' Return_Code is "00"; otherwise the provider's err_msg is returned.
    ''' </summary>
    Private Function Chain_UMS_PAY(ByVal nXsJe As Decimal, ByRef oChian_Return As China_UMS.China_UMS_Response_Para) As String
        Dim DHC_Pay As New China_UMS.China_UMS_Pay
        If nXsJe > 0 Then
            ' The amount is sent as whole cents; for example, 12.34 becomes "1234".
            ' Convert.ToInt32 rounds half-cents to the nearest even value.
            DHC_Pay.Pay(XsUse.Jqh, XsUse.Sky, CStr(Convert.ToInt32(nXsJe * 100)))
        Else
            Dim Winds As New China_UMS.frm_Select_C_T
            Winds.Je = nXsJe
            Winds.ShowDialog()
            Dim sSelType As String = Winds.sPayType
            Winds.Dispose()
            Select Case sSelType
                Case ""
                    ' Closing the dialog without a choice returns this message before
                    ' oChian_Return is assigned, so callers must check the text before using
                    ' oChian_Return.
                    Return "没有支付操作!"
                Case "C"
                    ' The negative amount is negated before conversion, so -5.50 is sent as "550".
                    DHC_Pay.Cancel_Pay(XsUse.Jqh, XsUse.Sky, CStr(Convert.ToInt32((0 - nXsJe) * 100)), "")
                Case "T"
                    DHC_Pay.refund_Pay(XsUse.Jqh, XsUse.Sky, CStr(Convert.ToInt32((0 - nXsJe) * 100)), "", "")
            End Select
        End If
        oChian_Return = DHC_Pay.oUMS_result
        If oChian_Return.Return_Code <> "00" Then
            Return oChian_Return.err_msg
        Else
            Return "OK"  '不报错就是付款成功了
        End If

    End Function

    ''' <summary>
    ''' Returns whatever sPayType the selection dialog leaves; the caller decides what to do with an
    ''' empty value.
    ''' </summary>
    Private Function get3PaySelect(ByVal nXsje As Decimal) As String
        Dim s3Type As String = ""

        Dim fLogin As New frm_Select3Pay
        fLogin.Je = nXsje
        fLogin.ShowDialog()
        s3Type = fLogin.sPayType
        Return s3Type
    End Function

    '获取第三方支付方式的动态码

    Private Function get3PayType(ByVal nJe As Decimal, ByRef sGmid As String) As String
        Dim Retem As String = "选择方式"
        ' Negative amounts skip scanning entirely, and both the return value and sGmid become
        ' "选择方式".
        If nJe < 0 Then
            sGmid = Retem
            Return Retem
        End If
        Dim fLogin As New frm_Get_3Pay_Id
        Dim sComName As String = ""
        Dim nCombates As Integer = 9600
        sComName = XsUse.Para.FacePay_Com.Value.ToLower
        ' The baud rate setting is parsed to an integer; anything that parses to zero or below
        ' falls back to 9600.
        nCombates = CInt(Val(StringHelper.Getstring(XsUse.Para.Facepay_BaudRate.Value, 1, ",", "9600")))
        If nCombates <= 0 Then nCombates = 9600
        fLogin.p_Use_Face_Scan = XsUse.Para.Facepay_sacn_Use.Value
        fLogin.p_com_port = sComName
        fLogin.p_com_BaudRate = nCombates
        fLogin.Je = nJe
        fLogin.ShowDialog()
        sGmid = ""
        sGmid = fLogin.sDynamic_Id
        fLogin.Dispose()
        If sGmid = "" Then
            Return ""
        Else
            ' Only the first four characters are tested, so any code that starts with "ERR:"
            ' counts as a scanner error and is returned as it is, without probing providers.
            If Mid(sGmid, 1, 4) = "ERR:" Then
                Return sGmid
            End If
        End If
        ' When check_All_Yl returns a value, the provider probing below is skipped.
        Retem = check_All_Yl()
        If Retem <> "" Then
            Return Retem
        End If
        Retem = check_More_Pay_Type(sGmid)
        Return Retem
    End Function
    ''' <summary>
    ''' Providers are probed in a fixed order and the first one that answers "OK" wins, so moving a
    ''' probe changes which provider claims a code that several would accept.
    ''' </summary>
    Public Function check_More_Pay_Type(ByVal sGmid As String) As String
        Dim sRetem As String = ""
        '发送指令到招行
        sRetem = check3PayType(sGmid, "CMBPAY")
        If sRetem = "OK" Then
            Return "CMBPAY"
        End If
        '发送指令到微信
        sRetem = check3PayType(sGmid, "WEIXINPAY")
        If sRetem = "OK" Then
            ' The probe is sent as "WEIXINPAY", but the caller receives "WXPAY".
            Return "WXPAY"
        End If
        '发送指令到支付宝付款
        sRetem = check3PayType(sGmid, "ALIPAY")
        If sRetem = "OK" Then
            Return "ALIPAY"
        End If
        '发送指令到WANJIKA付款
        sRetem = check3PayType(sGmid, "WANJIKA")
        If sRetem = "OK" Then
            Return "WANJIKA"
        End If
        '发送指令到腾讯QQ付款
        sRetem = check3PayType(sGmid, "QQPAY")
        If sRetem = "OK" Then
            Return "QQPAY"
        End If
        '发送指令到易派客
        sRetem = check3PayType(sGmid, "EPAY")
        If sRetem = "OK" Then
            Return "EPAY"
        End If
        '发送指令到广汇皇包
        sRetem = check3PayType(sGmid, "GHPAY")
        If sRetem = "OK" Then
            Return "GHPAY"
        End If
        '发送指令到新银联
        sRetem = check3PayType(sGmid, "YLPAY")
        If sRetem = "OK" Then
            Return "YLPAY"
        End If
        '发送指令到京东
        sRetem = check3PayType(sGmid, "JDPAY")
        If sRetem = "OK" Then
            Return "JDPAY"
        End If

        '发送指令到百度
        sRetem = check3PayType(sGmid, "BAIDUPAY")
        If sRetem = "OK" Then
            Return "BAIDUPAY"
        End If

        ' When no probe answers "OK", this is the reply from the last probe ("BAIDUPAY"), not an
        ' error from the earlier ones.
        Return sRetem '出错就返回出错信息

    End Function

    Public Function check_All_Yl() As String
        Dim ret As String = ""
        ' Reads a setting from the file named by XsUse.Para.WcfParaSetupFile, with "" as the
        ' default when the key is absent; when it counts as true, get3PayType treats every scanned
        ' code as "YLPAY_ALL".
        ret = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, "新版银联支付", "启用全部银联支付", "")
        If smartOneLight.Tools.isTrue(ret) Then Return "YLPAY_ALL"
        Return ""
    End Function


End Class
