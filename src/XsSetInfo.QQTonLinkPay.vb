Imports WeiXinPayClass
Imports System.Xml.Serialization
Imports System.Drawing
Imports smartOneLight.Tools
Partial Public Class XsSetInfo
    Implements IDisposable

    ''' <summary>
    ''' Returns "OK" when part of the scanned code falls in the range set up for sPayMode, otherwise
    ''' "". The start position, length and range come from the setup file's section named after the
    ''' mode, and each known mode has built-in defaults for any key left blank. Example: WEIXINPAY
    ''' with no settings uses start 1, length 2 and range "10-19", so the code "134..." yields "13",
    ''' which is passed to WeiXin_Tools.CheckNumIn together with the range string.
    ''' </summary>
    Public Function check3PayType(ByVal sBarcode As String, ByVal sPayMode As String) As String
        Dim sFirst As String = ""
        Dim slen As String = ""
        Dim sbz As String = ""
        Dim sBarcode_3 As String = ""

        sFirst = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, sPayMode, "bz_substring_first", "")
        slen = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, sPayMode, "bz_substring_len", "")
        sbz = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, sPayMode, "bz_ok", "")

        ' UCase makes the mode match case-insensitive, so "cmbpay" and "CMBPAY" get the same
        ' defaults.
        If UCase(sPayMode) = "CMBPAY" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "5"
            If sbz.Trim = "" Then sbz = "62355-62355"
        End If
        If UCase(sPayMode) = "JDPAY" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "2"
            If sbz.Trim = "" Then sbz = "41-45'"
        End If
        If UCase(sPayMode) = "YLPAY" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "2"
            If sbz.Trim = "" Then sbz = "62-65"
        End If
        If UCase(sPayMode) = "ALIPAY" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "2"
            If sbz.Trim = "" Then sbz = "20-29"
        End If
        If UCase(sPayMode) = "WEIXINPAY" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "2"
            If sbz.Trim = "" Then sbz = "10-19"
        End If
        If UCase(sPayMode) = "WANJIKA" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "2"
            If sbz.Trim = "" Then sbz = "86-89"
        End If
        If UCase(sPayMode) = "QQPAY" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "2"
            If sbz.Trim = "" Then sbz = "90-99"
        End If
        If UCase(sPayMode) = "EPAY" Then
            If sFirst.Trim = "" Then sFirst = "1"
            If slen.Trim = "" Then slen = "2"
            If sbz.Trim = "" Then sbz = "51-51"
        End If

        ' Modes with no built-in defaults still get start 1 and length 2 here, but they have no
        ' default range, so they return "" unless bz_ok is set in the setup file.
        If sFirst = "" Then sFirst = "1"
        If slen = "" Then slen = "2"
        ' Val turns a non-numeric setting into 0. Mid counts from 1, so start "1" with length "5"
        ' takes the first five characters.
        sBarcode_3 = Mid(sBarcode, CInt(Val(sFirst)), CInt(Val(slen)))
        If sbz.Trim = "" Then
            Return ""
        ElseIf WeiXin_Tools.CheckNumIn(sbz, sBarcode_3) Then
            Return "OK"
        End If
        Return ""
    End Function
    '#Region "QQPay"
    Private Function QQPay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oQQReturn As QQPayClass.QQ_ReturnCode_Pay) As String
        Dim oQQPartner As QQPayClass.QQ_Order_Pay = Nothing
        Dim sTmp As String = ""

        oQQPartner = MakeQQPay_Partner_Key()
        If oQQPartner Is Nothing Then
            ShowFormFix("QQ支付", "您所在的门店没有开通【QQ支付】功能！！", "", False)
            Return "ERR"
        Else
            ' Both the key and bargainor_id must be non-blank before any request is sent;
            ' otherwise the store sees a setup error and "ERR" is returned.
            If oQQPartner.orderInfo.Key.Trim = "" Or oQQPartner.orderInfo.bargainor_id.Trim = "" Then
                ShowFormFix("QQ支付", "您所在的门店【QQ支付】设置有错误,请联系公司!！", "", False)
                Return "ERR"
            End If
        End If

        If nXsJe > 0 Then
            sTmp = start_QQ_Pay(sGmId, nXsJe, oQQPartner, oQQReturn)
        End If
        If nXsJe < 0 Then
            sTmp = start_QQ_Refund(0 - nXsJe, oQQPartner, oQQReturn)
        End If

        Return sTmp
    End Function
    ''' <summary>
    ''' Takes a positive amount; QQPay has already negated the refund. The order-number marker is
    ''' read from the WeiXinPay section, not the QQPay section.
    ''' </summary>
    Private Function start_QQ_Refund(ByVal nXsJe As Decimal, ByVal oQQPay As QQPayClass.QQ_Order_Pay, ByRef oQQReturn As QQPayClass.QQ_ReturnCode_Pay) As String
        Dim sTmp As String = ""
        Dim ABZ As String = ""

        ABZ = RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "订单号区分标记", "")
        ' The device id names the store, till and cashier, with the marker added in brackets only
        ' when one is set. For example, with marker "A" it ends in "收款员(A)".
        If ABZ.Trim = "" Then
            oQQPay.orderInfo.sp_device_id = XsUse.Sc & "店" & XsUse.Jqh & "收款机" & XsUse.Sky & "收款员"
        Else
            oQQPay.orderInfo.sp_device_id = XsUse.Sc & "店" & XsUse.Jqh & "收款机" & XsUse.Sky & "收款员" & "(" & ABZ & ")"
        End If
        oQQPay.orderInfo.MD = XsUse.Sc
        oQQPay.orderInfo.JQH = XsUse.Skj
        oQQPay.orderInfo.ABZ = ABZ

        RaiseEvent ShowVipForm("结账", "正在进行QQ退货....", "", False)
        sTmp = ""
        Try
            ' Amounts go to the service in fen. Convert.ToInt32 rounds half to even, so 12.345
            ' becomes 1234.5 and then 1234, while 12.35 becomes 1235.
            oQQPay.orderInfo.refund_fee = Convert.ToInt32(nXsJe * 100)
            ' Only the exact string "OK" counts as success. Any other text is shown to the cashier
            ' and passed back unchanged as the result.
            sTmp = oQQPay.QQ_refund("", 0)
            If sTmp <> "OK" Then
                QQPayClass.QQTools.showMessage(sTmp, QQPayClass.frm_Message.Message_Icon.Error, "系统提示", ContentAlignment.MiddleCenter)
                Return sTmp
            Else
                oQQReturn = oQQPay.oReturn_Pay
                RaiseEvent ShowVipForm("结账", "正在进行QQ退货....", "", False)

            End If
        Catch ex As Exception
            ShowErr(ex, "")
            Return "ERR"
        Finally
            ' The Finally block runs on every path, including both early Returns and the exception
            ' path, so the closing progress event with True is always raised.
            RaiseEvent ShowVipForm("结账", "正在进行QQ结账....", "", True)
        End Try
        Return sTmp
    End Function
    ''' <summary>
    ''' Charges the scanned QQ code, sGmId, for nXsJe yuan. It returns "OK" when the charge
    ''' succeeds, either at once or after the wait dialog. Otherwise it returns the service's
    ''' message or "ERR".
    ''' </summary>
    Private Function start_QQ_Pay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByVal oQQPay As QQPayClass.QQ_Order_Pay, ByRef oQQReturn As QQPayClass.QQ_ReturnCode_Pay) As String
        Dim sQQ_Class_Tag As String = ""
        Dim sABZ As String = ""
        Dim sTmp As String = ""
        Dim sName As String = ""
        Dim sValue As String = ""
        Dim Item As String = ""

        sQQ_Class_Tag = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "QQ_Class_Tag", "")
        sABZ = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "订单号区分标记", "")
        sTmp = ""

        oQQPay.orderInfo.auth_code = sGmId
        ' The description uses the long name of the first sale item, so XsItems must hold at least
        ' one item. For example, it reads "<name>等3种商品:<store>店".
        oQQPay.orderInfo.desc = XsItems(0).Xs.longmc.value + "等" + get_XsItem_3Pay_Items_Count() + "种商品:" + XsUse.Sc + "店"

        For Each Item In sQQ_Class_Tag.Split(","c)
            GetPv(Item, sName, sValue, "=")
            Select Case UCase(sName)
                Case UCase("goods_tag")
                Case UCase("body")
            End Select
        Next
        If sABZ.Trim = "" Then
            oQQPay.orderInfo.sp_device_id = XsUse.Sc & "店" & XsUse.Jqh & "收款机" & XsUse.Sky & "收款员"
        Else
            oQQPay.orderInfo.sp_device_id = XsUse.Sc & "店" & XsUse.Jqh & "收款机" & XsUse.Sky & "收款员" & "(" & sABZ & ")"
        End If
        oQQPay.orderInfo.MD = XsUse.Sc
        oQQPay.orderInfo.ABZ = sABZ
        oQQPay.orderInfo.JQH = XsUse.Skj

        ' The total is sent in fen with half-to-even rounding, as in the refund.
        oQQPay.orderInfo.total_fee = Convert.ToInt32(nXsJe * 100)

        ' Make_sp_billno must run before out_trade_no is copied from sp_billno; otherwise the
        ' outgoing order number would be whatever sp_billno held before.
        oQQPay.Make_sp_billno()
        oQQPay.orderInfo.out_trade_no = oQQPay.orderInfo.sp_billno

        RaiseEvent ShowVipForm("结账", "正在进行【QQ结账】....", "", False)

        sTmp = ""
        Try
            ' The header-parsing switch is turned on just before the post, inside the same Try. An
            ' exception here or from the post is shown and ends the method with "ERR".
            SetAllowUnsafeHeaderParsing20(True)
            sTmp = oQQPay.PostQQ_Pay(sGmId)
        Catch ex As Exception
            ShowErr(ex, "")
            Return "ERR"
        Finally
            RaiseEvent ShowVipForm("结账", "正在进行【QQ】结账....", "", True)
        End Try

        ' The reply object is handed back to the caller on every outcome that gets past the Try,
        ' including a rejection.
        oQQReturn = oQQPay.oReturn_Pay
        If sTmp = "OK" Then
            Return "OK"
        ElseIf sTmp = "等待确认" Then
            Dim sOK As String = ""
            Dim frm As New QQPayClass.frm_wait_QQ_Pay
            frm.WOP = oQQPay
            frm.ShowDialog()
            sOK = frm.sReturn
            frm.Dispose()
            ' The reply is read again after the dialog closes, so the caller gets the state left
            ' by the dialog rather than the first reply.
            oQQReturn = oQQPay.oReturn_Pay
            If sOK = "OK" Then
                Return "OK"
            Else
                QQPayClass.QQTools.showMessage(sOK, QQPayClass.frm_Message.Message_Icon.Warn, "系统提示", ContentAlignment.MiddleCenter)
                Return sOK
            End If
        Else
            QQPayClass.QQTools.showMessage(sTmp, QQPayClass.frm_Message.Message_Icon.Warn, "系统提示", ContentAlignment.MiddleCenter)
            Return sTmp
        End If
    End Function
    '#Region "YL"
    Private Function MakeYL_Partner_Key() As YLPay.YL_Pay
        Dim oYL_Pay As New YLPay.YL_Pay
        Dim sA_md As String
        Dim sA_APPID As String
        Dim sA_MCHID As String
        Dim sA_Key As String
        Dim sTmp As String
        Dim sPos As String
        Dim ii As Integer
        Dim Key As String

        oYL_Pay.Pay_Para.terminalCode = ""
        oYL_Pay.Pay_Para.merchantCode = ""
        oYL_Pay.AppId = ""
        oYL_Pay.AppKey = ""

        ' The terminal code is kept per store under YLPay_Pos_<store number> and is shared by the
        ' pay, refund and seek parameters.
        sPos = RIni(XsUse.Para.WcfParaSetupFile, "新版银联支付", "YLPay_Pos_" & XsUse.Para.Scno.Value, "")
        ' Numbered entries are scanned from 1 up to 300. The scan stops at the first entry with a
        ' blank AppId, so entries after a gap are never read.
        For ii = 1 To 300
            sA_md = RIni(XsUse.Para.WcfParaSetupFile, "新版银联支付", "YLPay_md_" & ii.ToString, "")
            sA_APPID = RIni(XsUse.Para.WcfParaSetupFile, "新版银联支付", "YLPay_AppId_" & ii.ToString, "")
            sA_MCHID = RIni(XsUse.Para.WcfParaSetupFile, "新版银联支付", "YLPay_mchid_" & ii.ToString, "")
            sA_Key = RIni(XsUse.Para.WcfParaSetupFile, "新版银联支付", "YLPay_AppKey_" & ii.ToString, "")
            If sA_APPID.Trim = "" Then Exit For
            ' The first entry whose md list matches the store number wins. AppId and AppKey are
            ' stored encrypted and decrypted with DeAes, while the merchant code is stored as
            ' plain text.
            If CheckStrInList(sA_md, XsUse.Para.Scno.Value, 4) Then
                Key = "YLPAY_AES_KEY_PLACEHOLDER"
                oYL_Pay.AppId = EnDe.EnDe.DeAes(sA_APPID, Key)
                oYL_Pay.AppKey = EnDe.EnDe.DeAes(sA_Key, Key)
                oYL_Pay.Pay_Para.merchantCode = sA_MCHID
                oYL_Pay.Pay_Para.terminalCode = sPos

                oYL_Pay.Refund_Para.merchantCode = sA_MCHID
                oYL_Pay.Refund_Para.terminalCode = sPos

                oYL_Pay.Seek_Para.merchantCode = sA_MCHID
                oYL_Pay.Seek_Para.terminalCode = sPos

                oYL_Pay.Pay_Para.storeId = XsUse.Para.Scno.Value
                oYL_Pay.Pay_Para.operatorId = XsUse.Para.Skjid.Value

                oYL_Pay.Refund_Para.storeId = XsUse.Para.Scno.Value
                oYL_Pay.Refund_Para.operatorId = XsUse.Para.Skjid.Value

                Return oYL_Pay
            End If
        Next
        Return oYL_Pay
    End Function
    ''' <summary>
    ''' Uses the same numbered-entry scan in the cmbPay section, stopping at the first blank mid. On
    ''' a match, merNo is copied as plain text and mid, aid and the private key PEM are decrypted.
    ''' If nothing matches, an object with blank fields is returned.
    ''' </summary>
    Private Function MakeCMB_Partner_Key() As CMB_Pay.CMB_Pay_Class
        Dim oCMB_Pay As New CMB_Pay.CMB_Pay_Class
        Dim sA_md As String
        Dim sA_MERNO As String
        Dim sA_MID As String
        Dim sA_AID As String
        Dim sA_PrivateKeyPem As String
        Dim sTmp As String
        Dim sInfo As String
        Dim sPos As String
        Dim ii As Integer
        Dim Key As String

        oCMB_Pay.oPay_Para.mid = ""
        oCMB_Pay.oPay_Para.aid = ""
        oCMB_Pay.oPay_Para.privateKeyPem = ""

        For ii = 1 To 300
            sA_md = RIni(XsUse.Para.WcfParaSetupFile, "cmbPay", "cmb_md_" & ii.ToString, "")
            sA_MERNO = RIni(XsUse.Para.WcfParaSetupFile, "cmbPay", "cmb_merno_" & ii.ToString, "")
            sA_MID = RIni(XsUse.Para.WcfParaSetupFile, "cmbPay", "cmb_mid_" & ii.ToString, "")
            sA_AID = RIni(XsUse.Para.WcfParaSetupFile, "cmbPay", "cmb_aid_" & ii.ToString, "")
            sA_PrivateKeyPem = RIni(XsUse.Para.WcfParaSetupFile, "cmbPay", "cmb_PrivateKeyPem_" & ii.ToString, "")

            If sA_MID.Trim = "" Then Exit For
            If CheckStrInList(sA_md, XsUse.Para.Scno.Value, 4) Then
                Key = "CMB_AES_KEY_PLACEHOLDER"
                oCMB_Pay.oPay_Para.merNo = sA_MERNO
                oCMB_Pay.oPay_Para.mid = EnDe.EnDe.DeAes(sA_MID, Key)
                oCMB_Pay.oPay_Para.aid = EnDe.EnDe.DeAes(sA_AID, Key)
                oCMB_Pay.oPay_Para.privateKeyPem = EnDe.EnDe.DeAes(sA_PrivateKeyPem, Key)

                Return oCMB_Pay
            End If
        Next

        Return oCMB_Pay
    End Function
    ''' <summary>
    ''' Uses the same scan in the 通联支付 section, stopping at the first blank cusid. appid and cusid
    ''' are stored as plain text and only the key is decrypted. With no match, appid, cusid and key
    ''' stay "", which Tonlink_Pay_GM treats as a setup error.
    ''' </summary>
    Private Function MakeTonLink_Partner_Key() As TonLinkPay.TonLink_Pay
        Dim OTLP As New TonLinkPay.TonLink_Pay
        Dim sKey As String
        Dim sA_md As String
        Dim sTmp As String
        Dim sA_appid As String
        Dim sA_cusid As String
        Dim sA_Key As String


        Dim ii As Integer
        Dim Pos As Integer

        OTLP.appid = ""
        OTLP.cusid = ""
        OTLP.key = ""

        For ii = 1 To 300
            sA_md = RIni(XsUse.Para.WcfParaSetupFile, "通联支付", "TLpay_md_" & ii.ToString, "")
            sA_appid = RIni(XsUse.Para.WcfParaSetupFile, "通联支付", "TLpay_AppId_" & ii.ToString, "")
            sA_cusid = RIni(XsUse.Para.WcfParaSetupFile, "通联支付", "TLpay_cusid_" & ii.ToString, "")
            sA_Key = RIni(XsUse.Para.WcfParaSetupFile, "通联支付", "TLpay_Key_" & ii.ToString, "")
            If sA_cusid.Trim = "" Then Exit For
            If CheckStrInList(sA_md, XsUse.Para.Scno.Value, 4) Then
                sKey = "TONLINK_AES_KEY_PLACEHOLDER"
                OTLP.appid = sA_appid
                OTLP.cusid = sA_cusid
                OTLP.key = ""
                OTLP.key = EnDe.EnDe.DeAes(sA_Key, sKey)
                Exit For
            End If
        Next
        Return OTLP
    End Function
    ''' <summary>
    ''' A positive amount is charged and a negative amount is refunded by its absolute value. Zero
    ''' makes no call and returns "".
    ''' </summary>
    Private Function Tonlink_Pay_GM(ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oTL_Return As Object, ByRef sOld_od As String) As String
        Dim sTmp As String = ""
        Dim oTLP As TonLinkPay.TonLink_Pay = Nothing


        oTLP = MakeTonLink_Partner_Key()
        If oTLP Is Nothing Then
            ShowFormFix("通联支付", "您所在的门店没有开通【通联支付】功能！！", "", False)
            Return "ERR"
        Else
            ' All three of appid, cusid and key must be non-blank before any request is sent.
            If oTLP.appid.Trim = "" Or oTLP.cusid.Trim = "" Or oTLP.key.Trim = "" Then
                ShowFormFix("通联支付", "您所在的门店【通联支付】设置有错误,请联系公司!！", "", False)
                Return "ERR"
            End If
        End If
        If nXsJe > 0 Then
            sTmp = starTLPay(sGmId, nXsJe, oTLP, oTL_Return, sText, sOld_od)
            ' After a failed charge, the service is queried through Seek_Pay_Err, and that query's
            ' answer becomes the result. A query answering "OK" therefore makes the sale count as
            ' paid, and the failure notice appears only when the query also fails.
            If sTmp <> "OK" Then
                sTmp = oTLP.Seek_Pay_Err("", True)
                If sTmp <> "OK" Then
                    ShowFormFix("通联支付", "【通联支付】本次支付失败!", "", False)
                End If
                Return sTmp
            End If
        End If
        If nXsJe < 0 Then
            sTmp = start_TL_Refund(0 - nXsJe, oTLP, oTL_Return)
        End If
        Return sTmp
    End Function
    ''' <summary>
    ''' Receives a positive amount. The cashier must scan a refund code in a modal dialog before
    ''' anything is sent, and an empty code returns "ERR:没有扫描退货码!" with no service call.
    ''' </summary>
    Private Function start_TL_Refund(ByVal nXsJe As Decimal, ByVal oTLP As TonLinkPay.TonLink_Pay, ByRef oPay_Seek_Return As TonLinkPay.TonLink_Return) As String
        Dim sTmp As String = ""
        Dim sDynamic_Id As String = ""
        Dim frm As New TonLinkPay.frm_Get_Dynamic_Id


        frm.ShowMode = TonLinkPay.TonLink_Tools.E_Get_Id_Mode.退货
        ' The dialog is given the amount as a negative number again. For example, a refund of 20
        ' reaches this method as 20 and the dialog shows -20.
        frm.Je = 0 - nXsJe
        frm.ShowDialog()
        sDynamic_Id = frm.sDynamic_Id
        frm.Dispose()
        If sDynamic_Id = "" Then
            TonLinkPay.TonLink_Tools.showMessage("没有扫描退货码!", TonLinkPay.frm_TL_Message.Message_Icon.Error, "系统提示", ContentAlignment.MiddleCenter)
            Return "ERR:没有扫描退货码!"
        End If

        Dim sout_trade_no As String = ""
        Dim stransaction_id As String = ""

        oTLP.subbranch = XsUse.Sc
        ' Int truncates, so 20 becomes 2000 fen and 12.345 becomes 1234.
        oTLP.trxamt = Int(nXsJe * 100)

        RaiseEvent ShowVipForm("结账", "正在进行【通联支付退款】....", "", False)
        oPay_Seek_Return = oTLP.refund(sDynamic_Id, Nothing, False)
        RaiseEvent ShowVipForm("结账", "正在进行【通联支付退款】....", "", True)
        ' get_Return_Pay_Over reduces the reply to "OK" or a message. Anything other than "OK" is
        ' shown and returned.
        sTmp = TonLinkPay.TonLink_Tools.get_Return_Pay_Over("PAY", oPay_Seek_Return)

        If sTmp = "OK" Then
            Return "OK"
        Else
            CMB_Pay.CMB_Tools.showMessage(sTmp, CMB_Pay.frm_Message.Message_Icon.Warn, "系统提示", ContentAlignment.MiddleCenter)
            Return sTmp
        End If
    End Function

    ''' <summary>
    ''' Charges the scanned code. The goods list is built from the amount in fen using
    ''' Convert.ToInt32, while trxamt is truncated with Int.
    ''' </summary>
    Private Function starTLPay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByVal OTPL As TonLinkPay.TonLink_Pay, ByRef oTL_Seek_Return As TonLinkPay.TonLink_Return,
                               ByVal sInfo As String, ByRef sOld_od As String) As String
        Dim sTmp As String = ""
        Dim OTPG As TonLinkPay.TonLink_Goods = Nothing
        Dim sName As String = ""
        Dim sValue As String = ""
        Dim Item As String = ""
        Dim S_body As String = ""
        Dim s_attach As String = ""

        OTPG = get_TL_Goods(Convert.ToInt32(nXsJe * 100))

        OTPL.subbranch = XsUse.Sc
        OTPL.authcode = sGmId
        OTPL.trxamt = Int(nXsJe * 100).ToString

        RaiseEvent ShowVipForm("结账", "正在进行【通联支付】....", "", False)
        Try
            ' Pay's exceptions are caught and shown, and the method returns "ERR". The closing
            ' progress event is raised with True in every case.
            oTL_Seek_Return = OTPL.Pay(OTPG, False)
        Catch ex As Exception
            ShowErr(ex, "")
            Return "ERR"
        Finally
            RaiseEvent ShowVipForm("结账", "正在结束行通联支付....", "", True)
        End Try

        sTmp = TonLinkPay.TonLink_Tools.get_Return_Pay_Over("PAY", oTL_Seek_Return)
        If sTmp = "OK" Then
            Return "OK"
        Else
            CMB_Pay.CMB_Tools.showMessage(sTmp, CMB_Pay.frm_Message.Message_Icon.Error, "系统提示", ContentAlignment.MiddleCenter)
            Return sTmp
        End If
    End Function
    ''' <summary>
    ''' Checks the 新版银联支付 setup in order: AppId and AppKey first, then the merchant code, then the
    ''' terminal code. Each failing check shows its own message and returns "ERR" before any payment
    ''' request.
    ''' </summary>
    Private Function YL_PAY_ALL_GM(ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oYL_Pay_Return As Object, ByRef sOld_od As String) As String
        Dim sTmp As String = ""
        Dim oYL_Pay As YLPay.YL_Pay = Nothing


        oYL_Pay = MakeYL_Partner_Key()
        If oYL_Pay Is Nothing Then
            ShowFormFix("银联支付", "您所在的门店没有开通【银联支付】功能！！", "", False)
            Return "ERR"
        Else
            If oYL_Pay.AppId.Trim = "" Or oYL_Pay.AppKey = "" Then
                ShowFormFix("银联支付", "您所在的门店【银联支付】设置有错误,请联系公司!！", "", False)
                Return "ERR"
            End If

            If oYL_Pay.Pay_Para.merchantCode.Trim = "" Then
                ShowFormFix("银联支付", "您所在的门店【银联支付】没有设置商户号!！", "", False)
                Return "ERR"
            End If

            If oYL_Pay.Pay_Para.terminalCode.Trim = "" Then
                ShowFormFix("银联支付", "您所在的门店【银联支付】没有绑定终端号!！", "", False)
                Return "ERR"
            End If

        End If

        If nXsJe > 0 Then
            sTmp = starYLPay(sGmId, nXsJe, oYL_Pay, oYL_Pay_Return, sText, sOld_od)
            ' On a failed charge, the payment is queried again. The query's reply object replaces
            ' oYL_Pay_Return, and the query's answer becomes the result, so "OK" from the query
            ' counts as paid.
            If sTmp <> "OK" Then
                sTmp = oYL_Pay.Seek_Pay_Err("", True)
                oYL_Pay_Return = oYL_Pay.Seek_Err_Return
                If sTmp <> "OK" Then
                    ShowFormFix("银联支付", "【银联支付】本次支付失败!" & vbCrLf & sTmp, "", False)
                End If
                Return sTmp
            End If

        End If
        ' Refunds receive the absolute amount, so -15 is passed on as 15.
        If nXsJe < 0 Then
            sTmp = start_YL_Refund(0 - nXsJe, oYL_Pay, oYL_Pay_Return)
        End If

        Return sTmp
    End Function

End Class
