Imports smartOneLight
Imports System.Data.SqlClient
Imports seaPosTableInfo
Imports Esc_Print
Imports System.Math
Imports JsonClass

Partial Class XsSetInfo
    Implements IDisposable
    'id 代表某种付款方式
    'sExt_Para format:para1=XXX,para2=YYY,ParaN=NNN 

    Sub JzFs(sId As String, sExt_Para As String, Optional sCall_para As String = "")


        Dim e As Decimal = 0@

        '默认是非网络支付结算---------------------
        XsUse.P_interNet_Pay = False

        '加载结算的时候,--目前结算模式到空--------为什么不判断是否结算模式，因为wzinfo 用的是付款模式
        P_NowJzMode = ""
        '------------------------------------------
        XsUse.AliPay_OD = ""
        ' Clears the AliPay_* fields left by any earlier payment attempt, so values from a
        ' previous scan do not carry into this tender.
        XsUse.AliPay_TD = ""
        XsUse.AliPay_UD = ""
        XsUse.AliPay_BackOnlyid = ""

        If NoXs() Then Exit Sub
        If XsUse Is Nothing Then Exit Sub

        ' When the Xsxj parameter is "Y", a subtotal must have been taken first (XjOk). Otherwise
        ' the typed input is thrown away and the cashier is prompted to press subtotal.
        If XsUse.Para.Xsxj.Value = "Y" Then
            If XjOk = False Then
                XsUse.Text = ""

                XsUse.DisplayText = "结账前请先按【小计】"
                Exit Sub
            End If
        End If
        '支付宝---------------------------------------
        '
        If Me.check3Pay = True Then
            ' check3Pay reports a third-party payment already on this sale, and no other tender
            ' may be added alongside it.
            ShowFormFix("第三方支付提示", "使用【第三方支付】不能与其他支付一起使用!!", "", False)
            Exit Sub
        End If

        Dim sText As String, xj As Decimal = 0@, fkje As Decimal = 0@
        sText = XsUse.Text.Trim
        ' Val compares the two as numbers, so typed text above maxNumeric is refused; for example,
        ' a maxNumeric of "10000" rejects "12000". Empty text gives Val 0, so an empty input
        ' always passes and later falls back to a default amount.
        If Val(sText) > Val(XsUse.Para.maxNumeric.Value) Then
            XsUse.Text = ""
            XsUse.DisplayText = "收款数据大于[" & XsUse.Para.maxNumeric.Value & "]"
            Exit Sub
        End If

        ' The input box is emptied once its text has been kept in sText, so every path below
        ' leaves the box blank.
        XsUse.Text = ""

        ' The DeleteAllXsfk("Code") / DeleteXsfk("Code") pair is used on every exit path and runs
        ' only while no tender lines exist. Here it is skipped when the voucher step calls back
        ' during a third-party payment.
        If UCase(sCall_para) <> "3PAY_CALL_VOU" Then
            If XsFkItems.Count <= 0 Then
                DeleteAllXsfk("Code")
                DeleteXsfk("Code")
            End If
        End If
        '3PAY_CALL_VOU
        If UCase(sId) = "3PAY" Then
            ' For 3PAY, e takes the amount GetFkje_Can_With_3Pay allows with a third-party
            ' payment.
            e = GetFkje_Can_With_3Pay()
        End If
        '-------------------------------
        If (UCase(sId) <> "3PAY") And (UCase(sCall_para) <> "3PAY_CALL_VOU") Then
            ' A direct tender is recorded in P_NowJzMode at once. For 3PAY, P_NowJzMode is set
            ' later, once the scanned code type is known.
            P_NowJzMode = UCase(sId)
            If XsMode <> UiMode.JzMode Then JzChgJzMode()
        End If
        '-------------------------------


        If XsMode <> UiMode.JzMode Then JzChgJzMode()

        ' Ordinary tenders call both voucher routines with an empty argument. 3PAY calls them
        ' later with "3PAY_CALL_VOU", and VOU is itself the voucher path.
        If UCase(sId) <> "VOU" And UCase(sId) <> "3PAY" Then
            Vou_Item.Vou_Flash_Pay("")
            Vou_Item.Vou_Red_Pay("")
        End If

        ' xj is the sale total and fkje the sum already tendered. Both are read after the mode
        ' switch and the voucher calls, so whatever those calls changed is counted.
        xj = Hjje(HjMode.XS)
        fkje = GetFkje()

        If XsFkItems.Count <= 0 Then

            ' On the first tender, empty input defaults to the whole total. A zero or negative
            ' total, such as a return, gives "0".
            If sText.Trim = "" Then
                If xj > 0@ Then
                    sText = xj.ToString
                Else
                    sText = "0"
                End If
            End If
        Else
            ' Abs lets this test work for returns, where both figures are negative. Once payments
            ' cover the total, only a tender id already on the list may continue; for example,
            ' with 100 paid in XJJZ on a 100 sale, ZPJZ stops here but XJJZ goes on.
            If Abs(fkje) >= Abs(xj) Then
                Dim bFind As Boolean = False

                For Each c As XsfkItemInfo In XsFkItems
                    If UCase(c.Xsfk.fkid.value) = UCase(sId) Then
                        bFind = True
                        Exit For
                    End If
                Next
                If bFind = False Then
                    If XsFkItems.Count <= 0 Then
                        DeleteAllXsfk("Code")
                        DeleteXsfk("Code")
                    End If

                    Exit Sub
                End If
            End If
            ' On a later tender, empty input defaults to the remaining balance; for example, a
            ' total of 100 with 30 paid gives "70".
            If sText.Trim = "" Then
                If xj > 0@ Then
                    sText = (xj - fkje).ToString
                Else
                    sText = "0"
                End If
            End If

        End If

        '---------------余额为负数,不进行任何处理------------
        If xj <= 0@ Then
            ' A VOU tender is refused when the total is zero or negative, and a message box is
            ' shown before leaving.
            If UCase(sId) = "VOU" Then
                XsUse.DisplayText = "【红包】不能使用到【退货】方式!!"
                ShowFormFix("红包", "【红包】不能使用到【退货】方式!!", "", False)
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If

                Exit Sub
            End If
        End If
        '结算组--------------------------------------------
        Dim sName As String = ""
        Dim bRed As Boolean = False

        ' User_Can_Jz_Group decides whether this tender may be used. When it refuses, the call
        ' ends here with no further message from this method.
        If User_Can_Jz_Group(sId) = False Then
            Exit Sub
        End If

        ' Maps the tender id to the display name sName and the flag bRed, which is set True only
        ' for VOU. Any id not listed shows an error and leaves before anything is stored.
        Select Case UCase(sId)
            Case "SD_YL_CARD_PAY"
                sName = "山东银联刷卡"
                bRed = False
            Case "SD_YL_PAY"
                sName = "山东银联云闪付"
                bRed = False
            Case "YL_FACE"
                sName = "银联刷脸支付"
                bRed = False
            Case "VOU"
                sName = "红包"
                bRed = True
            Case "XJJZ"
                sName = "现金结账"
                bRed = False
            Case "ZPJZ"
                sName = "支票结账"
                bRed = False
            Case "XYK"
                sName = "信用卡结账"
                ' For XYK, one interface value replaces the name with the parameter text itself.
                ' The other listed interface values keep the default name.
                Select Case UCase(XsUse.Para.Xyk_Interface.Value)
                    Case "银联商务"
                        sName = XsUse.Para.Xyk_Interface.Value
                    Case "卡帮卡"
                    Case "POS机"
                    Case "刷卡器"
                    Case ""
                End Select
                bRed = False
            Case "USER1"
                ' USER1 to USER9 are custom tenders whose names come straight from the matching
                ' parameters.
                sName = XsUse.Para.User1.Value
                bRed = False
            Case "USER2"
                sName = XsUse.Para.User2.Value
                bRed = False
            Case "USER3"
                sName = XsUse.Para.User3.Value
                bRed = False
            Case "USER4"
                sName = XsUse.Para.User4.Value
                bRed = False
            Case "USER5"
                sName = XsUse.Para.User5.Value
                bRed = False
            Case "USER6"
                sName = XsUse.Para.User6.Value
                bRed = False
            Case "USER7"
                sName = XsUse.Para.User7.Value
                bRed = False
            Case "USER8"
                sName = XsUse.Para.User8.Value
                bRed = False
            Case "USER9"
                sName = XsUse.Para.User9.Value
                bRed = False
            Case UCase("3PAY")
                sName = "第三方支付"
                bRed = False
            Case Else
                XsUse.DisplayText = "没有设置支付方式!!"
                ShowFormFix("支付方式错误", "使用的支付方式没有设置", "", False)
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If

                Exit Sub
        End Select
        '-------------------------------------------------------
        Dim tmp_ref_No As Object = Nothing

        '
        If UCase(sId) = "3PAY" Then
            Dim auth_code As String = ""
            Dim tmp_CodeType As String = ""

            ' get3PayType receives the outstanding balance. A result beginning with "ERR:" is
            ' shown to the cashier and ends the call.
            tmp_CodeType = get3PayType(xj - fkje, auth_code)

            If Mid(tmp_CodeType, 1, 4) = "ERR:" Then
                RaiseEvent ShowVipFormFix("支付码", tmp_CodeType, "Fix", False)
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If


                Exit Sub
            End If

            ' Err_msg starts as "ERR", so any path that reaches the check below without a payment
            ' call still counts as a failure.
            Dim Err_msg As String = "ERR"

            ' An empty auth_code means nothing was scanned. The voucher routines are still called
            ' with "3PAY_CALL_VOU" before leaving.
            If auth_code = "" Then
                XsUse.DisplayText = "没有扫描支付码!!"
                If XsMode <> UiMode.JzMode Then JzChgJzMode()
                Vou_Item.Vou_Flash_Pay("3PAY_CALL_VOU")
                Vou_Item.Vou_Red_Pay("3PAY_CALL_VOU")
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If

                Exit Sub
            End If
            ' Unless the type asks the cashier to choose, it becomes P_NowJzMode and the figures
            ' are read again after the voucher calls. xj then becomes the balance, used both as
            ' the amount charged and as sText; for example, a total of 80 with 20 paid charges 60.
            If tmp_CodeType <> "选择方式" Then
                P_NowJzMode = UCase(tmp_CodeType)

                '---------------------------------------------
                If XsMode <> UiMode.JzMode Then JzChgJzMode()
                Vou_Item.Vou_Flash_Pay("3PAY_CALL_VOU")
                Vou_Item.Vou_Red_Pay("3PAY_CALL_VOU")
                '-------------------------------------------
                xj = Hjje(HjMode.XS)
                fkje = GetFkje()
                ' sText first takes the total and is then overwritten with the balance, so only
                ' the balance is used.
                sText = xj.ToString
                xj = xj - fkje
                sText = xj.ToString

            End If
            ' Each recognised code type replaces sId with itself, sets the display name and calls
            ' its payment routine. Only the return value "OK" counts as paid.
            Select Case UCase(tmp_CodeType)

                Case "YLPAY_ALL"
                    sId = "YLPAY_ALL"
                    sName = "银联支付NEW"
                    Err_msg = YL_PAY_ALL_GM(auth_code, xj, sText, tmp_ref_No, "")
                Case "CMBPAY"
                    sId = "CMBPAY"
                    sName = "招行支付"
                    Err_msg = CMB_Pay_GM(auth_code, xj, sText, tmp_ref_No, "")

                Case "EPAY"
                    sId = "EPAY"
                    sName = "翼支付"
                    Err_msg = Thress_interface_Pay("EPAY", auth_code, xj, sText, tmp_ref_No)

                Case "YLPAY"
                    sId = "YLPAY"
                    sName = "银联支付"
                    Err_msg = Thress_interface_Pay("YLPAY", auth_code, xj, sText, tmp_ref_No)
                Case "JDPAY"
                    sId = "JDPAY"
                    sName = "京东支付"
                    Err_msg = Thress_interface_Pay("JDPAY", auth_code, xj, sText, tmp_ref_No)
                Case "GHPAY"
                    sId = "GHPAY"
                    sName = "工行支付"
                    Err_msg = Thress_interface_Pay("GHPAY", auth_code, xj, sText, tmp_ref_No)
                Case "BAIDUPAY"
                    sId = "BAIDUPAY"
                    sName = "百度支付"
                    Err_msg = Thress_interface_Pay("BAIDUPAY", auth_code, xj, sText, tmp_ref_No)
                Case "WANJIKA"
                    sId = "WANJIKA"
                    sName = "万集卡"
                    Err_msg = WanJiKa_Pay(auth_code, xj, sText, tmp_ref_No)
                Case "ALIPAY"
                    sId = "ALIPAY"
                    sName = "支付宝"
                    Err_msg = AliPay_GM(auth_code, xj, sText, tmp_ref_No, "")
                Case "WXPAY"
                    sId = "WXPAY"
                    sName = "微信支付"
                    Err_msg = WeiXinPay(auth_code, xj, sText, tmp_ref_No, "")

                Case "QQPAY"
                    sId = "QQPAY"
                    sName = "QQ支付"
                    Err_msg = QQPay(auth_code, xj, sText, tmp_ref_No)
                Case Else
                    ' For an unrecognised type, check_All_Yl may pick one. If it returns empty,
                    ' get3PaySelect lets the cashier choose, using xj, which is still the full
                    ' total on this path.
                    tmp_CodeType = check_All_Yl()

                    If tmp_CodeType = "" Then
                        tmp_CodeType = get3PaySelect(xj)
                    End If

                    Select Case UCase(tmp_CodeType)
                        Case "YLPAY_ALL"
                            sId = "YLPAY_ALL"
                            sName = "银联支付NEW"
                            P_NowJzMode = UCase(tmp_CodeType)
                            xj = Hjje(HjMode.XS) - GetFkje()
                            sText = xj.ToString
                            Err_msg = YL_PAY_ALL_GM(auth_code, xj, sText, tmp_ref_No, "")
                        Case "CMBPAY"
                            sId = "CMBPAY"
                            sName = "招行支付"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()


                            ' In the chosen-type branches, the mode is set and the figures are
                            ' recomputed here, because the earlier recompute was skipped for this
                            ' path.
                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString
                            Err_msg = CMB_Pay_GM(auth_code, xj, sText, tmp_ref_No, "")
                            ' This branch leaves at once on a failed result, without the shared
                            ' failure message further below.
                            If Err_msg <> "OK" Then Exit Sub

                        Case "EPAY"
                            sId = "EPAY"
                            sName = "翼支付"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = Thress_interface_Pay("EPAY", auth_code, xj, sText, tmp_ref_No)
                        Case "YLPAY"
                            sId = "YLPAY"
                            sName = "银联钱包"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = Thress_interface_Pay("YLPAY", auth_code, xj, sText, tmp_ref_No)
                        Case "JDPAY"
                            sId = "JDPAY"
                            sName = "京东钱包"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = Thress_interface_Pay("JDPAY", auth_code, xj, sText, tmp_ref_No)

                        Case "GHPAY"
                            sId = "GHPAY"
                            sName = "工行支付"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = Thress_interface_Pay("GHPAY", auth_code, xj, sText, tmp_ref_No)
                        Case "BAIDUPAY"
                            sId = "BAIDUPAY"
                            sName = "百度支付"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = Thress_interface_Pay("BAIDUPAY", auth_code, xj, sText, tmp_ref_No)
                        Case "WANJIKA"
                            sId = "WANJIKA"
                            sName = "万集卡"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = WanJiKa_Pay(auth_code, xj, sText, tmp_ref_No)
                            If Err_msg <> "OK" Then Exit Sub

                        Case "ALIPAY"

                            sId = "ALIPAY"
                            sName = "支付宝"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = AliPay_GM(auth_code, xj, sText, tmp_ref_No, "")
                            If Err_msg <> "OK" Then Exit Sub

                        Case "WXPAY"
                            sId = "WXPAY"
                            sName = "微信支付"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = WeiXinPay(auth_code, xj, sText, tmp_ref_No, "")
                            ' A failed WXPAY result in this branch runs the usual cleanup before
                            ' leaving.
                            If Err_msg <> "OK" Then
                                If XsFkItems.Count <= 0 Then
                                    DeleteAllXsfk("Code")
                                    DeleteXsfk("Code")
                                End If

                                Exit Sub
                            End If

                        Case "QQPAY"
                            sId = "QQPAY"
                            sName = "QQ支付"
                            P_NowJzMode = UCase(tmp_CodeType)
                            If XsMode <> UiMode.JzMode Then JzChgJzMode()

                            xj = Hjje(HjMode.XS)
                            fkje = GetFkje()
                            sText = xj.ToString
                            xj = xj - fkje
                            sText = xj.ToString

                            Err_msg = QQPay(auth_code, xj, sText, tmp_ref_No)
                            If Err_msg <> "OK" Then Exit Sub

                        Case Else
                            ' An empty choice means the cashier cancelled. A non-empty but unknown
                            ' type falls through with Err_msg still "ERR" and fails in the check
                            ' below.
                            If tmp_CodeType.Trim = "" Then
                                XsUse.DisplayText = "放弃第三方支付!!"
                                If XsFkItems.Count <= 0 Then
                                    DeleteAllXsfk("Code")
                                    DeleteXsfk("Code")
                                End If

                                Exit Sub
                            End If

                    End Select


                    '---------------------------------------------
            End Select

            ' Any result other than "OK" shows a failure box named after the tender and leaves, so
            ' nothing is stored for a failed payment.
            If Err_msg <> "OK" Then

                RaiseEvent ShowVipFormFix(sName, "支付失败!!", "FIX", False)

                XsUse.DisplayText = "第三方支付失败!!"
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If

                Exit Sub

            End If


        End If


        '-----------------------------------------------------


        If UCase(sId) = "YL_FACE" Then
            ' YL_FACE charges the outstanding balance through YL_Face_Pay, passing an empty code
            ' because no scan comes first.
            If XsMode <> UiMode.JzMode Then JzChgJzMode()

            Dim Err_msg As String = ""

            xj = Hjje(HjMode.XS)
            fkje = GetFkje()
            sText = xj.ToString
            xj = xj - fkje
            sText = xj.ToString

            Err_msg = Me.YL_Face_Pay("", xj, sText, tmp_ref_No, "")
            If Err_msg <> "OK" Then
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If

                Exit Sub
            End If

        End If


        ' SD_YL_PAY and SD_YL_CARD_PAY share YL_Face_Barcode_Pay. sId is passed so the routine can
        ' tell which of the two was pressed.
        If UCase(sId) = "SD_YL_PAY" Or UCase(sId) = "SD_YL_CARD_PAY" Then
            If XsMode <> UiMode.JzMode Then JzChgJzMode()

            Dim Err_msg As String = ""

            xj = Hjje(HjMode.XS)
            fkje = GetFkje()
            sText = xj.ToString
            xj = xj - fkje
            sText = xj.ToString

            Err_msg = YL_Face_Barcode_Pay(sId, "", xj, sText, tmp_ref_No, "")
            If Err_msg <> "OK" Then
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If

                Exit Sub
            End If

        End If

        '
        If UCase(sId) = "VOU" Then
            ' The voucher step must have returned sExt_Para beginning with "OK:". Otherwise the
            ' call leaves, and the prefix is removed before the fields are read.
            If Mid(sExt_Para, 1, 3) <> "OK:" Then
                If XsFkItems.Count <= 0 Then
                    DeleteAllXsfk("Code")
                    DeleteXsfk("Code")
                End If

                Exit Sub
            End If
            sExt_Para = ReplaceExp(sExt_Para, "OK:", "")

            Dim pid, id, st As String
            Dim e1 As Decimal = 0.0
            Dim s1 As String
            ' pid is read from the ID key and id from the pid key. sName later joins them as
            ' id:pid|amount|ST.
            pid = smartOneLight.Tools.getPropertyValue_User(sExt_Para, "ID", ",", "=", "")
            id = smartOneLight.Tools.getPropertyValue_User(sExt_Para, "pid", ",", "=", "")
            e1 = smartOneLight.Tools.getPropertyValue_User(sExt_Para, "je", ",", "=", "")

            st = smartOneLight.Tools.getPropertyValue_User(sExt_Para, "ST", ",", "=", "")
            ' For this ST value, the full voucher amount becomes the tender amount, with no cap.
            If st = "抢购" Then
                s1 = e1
                sName = id + ":" + pid + "|" + s1 + "|" + st
                sText = e1

            End If
            ' For this ST value, the amount is capped at the balance while s1 keeps the face
            ' value. For example, je 50 with 30 outstanding stores 30 but shows "50" in sName; the
            ' format also drops trailing zeros, so 12.50 shows as "12.5".
            If st = "红包" Then
                '保留位数,必须大于指定的值才不计

                s1 = Format(Val(e1), "######0.##")

                If Val(e1) > Convert.ToDouble((xj - fkje)) Then
                    e1 = (xj - fkje).ToString
                End If

                sName = id + ":" + pid + "|" + s1 + "|" + st
                sText = e1
            End If
        End If

        If UCase(sId) = "XYK" Then
            Dim chinaums_status As String = ""
            ' For XYK, only this interface value charges a card terminal here, via Chain_UMS_PAY
            ' with the balance, which the line books. On failure, the err_msg of tmp_ref_No is shown
            ' and the call leaves.
            Select Case UCase(XsUse.Para.Xyk_Interface.Value)
                Case "银联商务"
                    sText = (xj - fkje).ToString
                    chinaums_status = Chain_UMS_PAY(xj - fkje, tmp_ref_No)
                    If chinaums_status <> "OK" Then
                        XsUse.DisplayText = "【5】支付失败!!->" + tmp_ref_No.err_msg
                        If XsFkItems.Count <= 0 Then
                            DeleteAllXsfk("Code")
                            DeleteXsfk("Code")
                        End If
                        Exit Sub
                    End If
            End Select

        End If

        ' SetXsFkXx adds or changes the tender line with id, name, amount text, bRed flag and
        ' reference. JsSkje then recalculates the amounts from it.
        SetXsFkXx(sId, sName, sText, bRed, "CHANGE", Nothing, tmp_ref_No)

        Call JsSkje()

        ' When Ifshow is on, the new total is sent to the customer display.
        If XsUse.isTrue(XsUse.Para.Ifshow.Value) Then
            EscDisPlay.PrintData.PrintData(_RowAttach.PrintTotal)
        End If

        ' Money has already been taken for these ids, so P_interNet_Pay is set True (it was reset
        ' to False at the start) and JzOk closes the sale straight away.
        If UCase(sId) = "SD_YL_CARD_PAY" Or UCase(sId) = "SD_YL_PAY" Or UCase(sId) = "YL_FACE" Or UCase(sId) = "YLPAY_ALL" Or UCase(sId) = "CMBPAY" Or _
            UCase(sId) = "ALIPAY" Or UCase(sId) = "WXPAY" Or UCase(sId) = "WANJIKA" Or UCase(sId) = "QQPAY" Or UCase(sId) = "EPAY" Or _
            UCase(sId) = "BAIDUPAY" Or UCase(sId) = "GHPAY" Or UCase(sId) = "YLPAY" Or UCase(sId) = "JDPAY" Then
            XsUse.P_interNet_Pay = True
            JzOk()

        End If
        ' A card payment through that one interface also closes the sale at once. Other XYK
        ' interfaces leave the sale open for further tenders.
        If UCase(sId) = "XYK" Then
            Select Case UCase(XsUse.Para.Xyk_Interface.Value)
                Case "银联商务"
                    JzOk()
            End Select
        End If

        ' Final cleanup, run only if no tender lines ended up on the sale.
        If XsFkItems.Count <= 0 Then
            DeleteAllXsfk("Code")
            DeleteXsfk("Code")
        End If

    End Sub



End Class
