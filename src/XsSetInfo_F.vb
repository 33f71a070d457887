Imports System.Drawing.Printing
Imports ParaInfoClass.ParaInfoClass
Imports seaPosTableInfo.Para.clsTabPara
Partial Public Class XsSetInfo
    Implements IDisposable


    '是否有进行计次的VIP消费
    Private Function isJZVip() As Boolean
        Dim sResult As Boolean = False
        Dim sType As String = ""
        ' An empty or missing card list means no counted VIP consumption.
        If _SaleCardItems Is Nothing Then Return False
        If _SaleCardItems.Count <= 0 Then Return False
        ' Each business entry of the first card item is resolved through GetVipType. The function
        ' returns True at the first entry typed 支付, 现金卡 or 代金, and False if none matches.
        For Each Vip_Modi As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            sType = GetVipType(Vip_Modi)
            Select Case UCase(sType)
                Case "支付", "现金卡", "代金"
                    Return True
            End Select
        Next
        Return False
    End Function
    '是否可以自动计次
    Private Function isCanAutoJz(ByVal dForceAutoJz As Boolean) As Boolean
        ' A forced request skips the scan and always allows automatic counting.
        If dForceAutoJz = True Then Return True
        Dim sResult As Boolean = False
        Dim sType As String = ""
        If _SaleCardItems Is Nothing Then Return False
        If _SaleCardItems.Count <= 0 Then Return False
        For Each Vip_Modi As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            ' Unlike isJZVip, this reads type.value directly instead of going through GetVipType,
            ' so only an entry whose raw value is exactly 模式.结账模式 returns True.
            sType = Vip_Modi.type.value
            Select Case UCase(sType)
                Case "模式.结账模式"
                    Return True
                Case Else
            End Select
        Next
        Return False
    End Function


    Public Sub Clear_Vip()
        ' Clear empties the existing lists instead of replacing them, so any other reference to
        ' the same list objects also sees them empty.
        If _SaleCardItems IsNot Nothing Then _SaleCardItems.Clear()
        If _JzCardItems IsNot Nothing Then _JzCardItems.Clear()
    End Sub

    '检测如果VIP有密码，那么需要输入密码
    Private Function checkVipPassword() As Boolean
        Dim sPassword As String = ""
        ' Only the password of the first payment line that carries a Vip is used; any later VIP
        ' lines are not checked.
        For Each XsFkItem As IxdeTro.XsfkItemInfo In XsFkItems
            If XsFkItem.Vip Is Nothing Then
            Else
                sPassword = XsFkItem.Vip.Card.kl.value.ToString
                Exit For
            End If
        Next
        ' A blank or whitespace-only card password passes without a prompt, and so does a missing
        ' GetPassword delegate.
        If sPassword.Trim = "" Then Return True
        Dim sMPass As String = ""
        If GetPassword Is Nothing Then Return True
        sMPass = GetPassword("请输入消费密码")
        ' The comparison is exact and case-sensitive, and the typed text is not trimmed, so one
        ' stray space fails the check.
        If sMPass = sPassword Then Return True
        Return False
    End Function
    '检测是否存在VIP的收款
    Private Function checkHaveVip() As Boolean
        Dim nHave As Boolean = False
        Dim sPayNameCls As String = ""
        If _SaleCardItems.Count > 0 Then
            ' A first card item whose Q_Z is "O" counts as VIP collection straight away, without
            ' looking at its entries.
            If _SaleCardItems(0).Q_Z = "O" Then Return True
        End If
        If _SaleCardItems.Count > 0 Then
            ' A points entry (积分) marks the sale as having VIP collection. Entries whose resolved
            ' type is empty are skipped.
            For Each yw As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
                sPayNameCls = GetVipType(yw)
                Select Case UCase(sPayNameCls)
                    Case "积分"
                        nHave = True
                        Exit For
                    Case ""
                        Continue For
                    Case Else
                End Select
            Next
        End If
        If nHave = True Then
            Return nHave
        End If
        ' Otherwise any payment line with a Vip attached is enough.
        For Each XsFkItem As IxdeTro.XsfkItemInfo In XsFkItems
            If XsFkItem.Vip IsNot Nothing Then
                nHave = True
                Exit For
            End If
        Next
        Return nHave
    End Function
    '获取VIP返回错误，并显示到前台
    Private Function get_Vip_Check_Return(ByVal sCheck_Bz As String) As String
        ' Four known server status codes are turned into readable errors, which are also stored in
        ' DisplayText. Any other reply, including one starting with "OK:", comes back unchanged,
        ' so callers can still test its prefix.
        If sCheck_Bz = "NZ" Then
            XsUse.DisplayText = "(error) Vip服务器 没有发现安全认证码！！"
            Return XsUse.DisplayText
        End If
        If sCheck_Bz = "NODOG" Then
            XsUse.DisplayText = "(error) Vip 安全设备验证错误！！"
            Return XsUse.DisplayText
        End If
        If sCheck_Bz = "D" Then
            XsUse.DisplayText = "(error) Vip服务器 安全设备未注册！！"
            Return XsUse.DisplayText
        End If
        If sCheck_Bz = "X" Then
            XsUse.DisplayText = "(error) Vip服务器 安全设备已经停用！！"
            Return XsUse.DisplayText
        End If
        Return sCheck_Bz
    End Function

    '充值
    Public Function VipFill(ByVal sMode As String, ByVal sId As String, ByVal mingId As String, ByVal sPassword As String, ByVal sJe As String, ByVal sPay_mode As String, ByVal sPay_Code As String, ByVal sVip_Tel As String) As String
        ' The top-up runs as two server calls: a validation call, then the real call with sMode,
        ' made after the cashier picks a pay mode and any mobile payment succeeds. The result is
        ' the mapped server reply, or a text saying why the flow stopped early.
        Dim PtObj As Object = Nothing
        Dim UserDs As DataSet = Nothing
        Dim myVip As New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Try
        Dim retValue As String = ""
        Dim nError As Boolean = False
        Dim bIsShowPay As Boolean = False

        Dim ErrMsg As String = ""
        Dim ptDz As String = "" '充值
        Dim OrderId As String = ""
        Dim OdCode As String = ""
        Dim TradeId As String = ""
        Dim WxOpenid As String = ""
        Dim OnlyId As String = ""
        Dim paySubTitle As String = "" '支付标题
        Dim BakPrint_String As String = ""
        Dim payType_name As String = ""
        ' The setting 会员卡/充值显示提示信息 defaults to "False". When it is true, every slip this method
        ' prints is also shown in a message box.
        retValue = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "会员卡", "充值显示提示信息", "False")

        ' ptDz starts as "Ny;VIP;0" and gains a payment-detail segment before the real call. The
        ' validation call sends only Ny in that position.
        ptDz = XsUse.Ny & ";" & "VIP" & ";" & "0"
        RaiseEvent ShowVipForm("充值/积分", "正在检测充值信息有效性...", "", False)
        ' The amount goes through Val, so "12.5abc" becomes 12.5 and non-numeric text becomes 0.
        ErrMsg = myVip.VipFill("检测充值", XsUse.Sc, XsUse.Skj, XsUse.Sky, sId, sPassword, Val(sJe), XsUse.Ny)
        ErrMsg = get_Vip_Check_Return(ErrMsg)
        RaiseEvent ShowVipForm("充值/积分", "正在检测充值信息有效性...", "", True)
        ' Only a reply starting exactly with "OK:" lets the top-up continue. Any other reply,
        ' mapped or not, is returned to the caller.
        If Mid(ErrMsg, 1, 3) = "OK:" Then

        Else
            Return ErrMsg
        End If
        bIsShowPay = True
        '检测成功,获取支付方式
        Dim frm As New frm_Vip_Fill_Pay

        ' The dialog is modal. Only DialogResult.No cancels; any other result goes on with
        ' frm.pay_mode.
        frm.ShowDialog()
        If frm.DialogResult = Windows.Forms.DialogResult.No Then
            frm.Dispose()
            Return "取消【充值/充积分/充次数】"
        End If
        sPay_mode = frm.pay_mode
        frm.Dispose()
        ' Modes other than 3PAY need the cashier to confirm with Yes in a dialog that names the
        ' mode and defaults to NO.
        If UCase(sPay_mode) <> "3PAY" Then
            payType_name = sPay_mode
            If smartOneLight.GetMsg.YesNo("是否以【" & payType_name & "】的方式进行充值?", "NO", "系统提示") <> "Y" Then
                Return "用户取消充值!"
            End If
        End If
        If UCase(sPay_mode) = "3PAY" Then
            Dim sXsAuthCode As String = ""
            Dim PayNamecls As String = ""
            ' The provider name is returned, and the scanned code is read from sXsAuthCode after
            ' the call; if it is still empty, the method stops before charging.
            PayNamecls = get3PayType(Val(sJe), sXsAuthCode)
            If Mid(PayNamecls, 1, 4) = "ERR:" Then
                RaiseEvent ShowVipFormFix("支付码", PayNamecls, "Fix", False)
                Return "支付错误," & PayNamecls
            End If
            Dim PayResult As String = "" '用户支付结果

            If sXsAuthCode = "" Then Return "没有扫描支付码"
            paySubTitle = "会员充值【" & sVip_Tel & "】"
            ' Each provider call charges Val(sJe) and fills PtObj and OdCode. payType_name then
            ' replaces the mode name on slips and in ptDz.
            Select Case UCase(PayNamecls)
                Case "ALIPAY"
                    PayResult = AliPay_GM(sXsAuthCode, Val(sJe), paySubTitle, PtObj, OdCode)
                    payType_name = "【支付宝】支付"
                Case "WXPAY"
                    PayResult = WeiXinPay(sXsAuthCode, Val(sJe), paySubTitle, PtObj, OdCode)
                    payType_name = "【微信】支付"
                Case "CMBPAY"
                    PayResult = CMB_Pay_GM(sXsAuthCode, Val(sJe), paySubTitle, PtObj, OdCode)
                    payType_name = "【招行】支付"
                Case Else
                    RaiseEvent ShowVipFormFix("充值支付失败", "不支持的支付形式!", "Fix", False)
                    Return "不支持的支付形式"
            End Select
            ' A missing response object or any result other than "OK" prints a failure slip with
            ' OdCode for refund checks. The method then returns before the server top-up, so the
            ' card is not credited.
            If PtObj Is Nothing Or PayResult <> "OK" Then
                BakPrint_String = ""
                BakPrint_String = BakPrint_String & "【-XX-  支付失败  -XX-】" & vbCrLf
                BakPrint_String = BakPrint_String & "会员:" & mingId & "(" & sVip_Tel & ")" & vbCrLf
                BakPrint_String = BakPrint_String & "=================================" & vbCrLf
                BakPrint_String = BakPrint_String & "  门店:" & XsUse.Sc & vbCrLf
                BakPrint_String = BakPrint_String & "收款机:" & XsUse.Jqh & vbCrLf
                BakPrint_String = BakPrint_String & "收款员:" & XsUse.Sky & vbCrLf
                BakPrint_String = BakPrint_String & "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX" & vbCrLf
                BakPrint_String = BakPrint_String & "|   " & payType_name & "     失败|" & vbCrLf
                BakPrint_String = BakPrint_String & "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX" & vbCrLf
                BakPrint_String = BakPrint_String & "日结日期:" & XsUse.Ny & vbCrLf
                BakPrint_String = BakPrint_String & "退款码(od):" & OdCode & vbCrLf
                BakPrint_String = BakPrint_String & "收款机时间:" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & vbCrLf
                BakPrint_String = BakPrint_String & "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX" & vbCrLf
                BakPrint_String = BakPrint_String & "注意:请核实顾客手机是否支付成功!!" & vbCrLf
                BakPrint_String = BakPrint_String & "     并请留下手机支付截图!!" & vbCrLf
                BakPrint_String = BakPrint_String & "     如果支付成功,请跟顾客解释," & vbCrLf
                BakPrint_String = BakPrint_String & "     将提交财务核查进行退款或者充值" & vbCrLf
                EscPrint.PrintData.printString(BakPrint_String)
                If smartOneLight.Tools.isTrue(retValue) Then smartOneLight.Tools.ShowMsg(BakPrint_String, "")
                Return "第三方支付返回【支付错误】"
            Else
                ' Each block matches the exact runtime type of PtObj and copies the order number,
                ' provider trade number and payer. For the CMB type the payer is the fixed text
                ' 招行支付, and for the V2 Alipay type OnlyId is set equal to the payer.
                If PtObj.GetType Is GetType(CMB_Pay.CMB_Seek_Return) Then
                    OrderId = DirectCast(PtObj, CMB_Pay.CMB_Seek_Return).body.merOrderNo
                    TradeId = DirectCast(PtObj, CMB_Pay.CMB_Seek_Return).body.cmbOrderNo
                    WxOpenid = "招行支付"
                    OnlyId = DirectCast(PtObj, CMB_Pay.CMB_Seek_Return).body.merOrderNo
                End If
                If PtObj.GetType Is GetType(WeiXinPayClass.WeiXin_ReturnCode_Pay) Then
                    OrderId = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).out_trade_no
                    TradeId = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).transaction_id
                    WxOpenid = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).openid
                    OnlyId = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).out_trade_no
                End If
                If PtObj.GetType Is GetType(WeiXinPayClass.WeiXin_ReturnCode_Pay) Then
                    OrderId = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).out_trade_no
                    TradeId = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).transaction_id
                    WxOpenid = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).openid
                    OnlyId = DirectCast(PtObj, WeiXinPayClass.WeiXin_ReturnCode_Pay).out_trade_no
                End If
                If PtObj.GetType Is GetType(AliPayClass.AliPayReturn) Then
                    OrderId = DirectCast(PtObj, AliPayClass.AliPayReturn).Reaponse.out_trade_no
                    TradeId = DirectCast(PtObj, AliPayClass.AliPayReturn).Reaponse.trade_no
                    WxOpenid = DirectCast(PtObj, AliPayClass.AliPayReturn).Reaponse.buyer_user_id
                    OnlyId = DirectCast(PtObj, AliPayClass.AliPayReturn)._BackJeOnlyid
                End If
                If PtObj.GetType Is GetType(Alipay_Class_V2.Alipay_Return_V2) Then
                    OrderId = DirectCast(PtObj, Alipay_Class_V2.Alipay_Return_V2).out_trad_no
                    TradeId = DirectCast(PtObj, Alipay_Class_V2.Alipay_Return_V2).trade_no()
                    WxOpenid = DirectCast(PtObj, Alipay_Class_V2.Alipay_Return_V2).payer()
                    OnlyId = WxOpenid
                End If
            End If
        End If
        ' For example, 3PAY through WeChat with order A1, trade T1 and payer P1 appends
        ' ";pay_mode=3PAY,od=A1,td=T1,payer=P1,pay_name=【微信】支付". For other modes od, td and payer
        ' stay empty.
        ptDz = ptDz & ";" & "pay_mode=" & sPay_mode & ",od=" & OrderId & ",td=" & TradeId & ",payer=" & WxOpenid & ",pay_name=" & payType_name


        XsUse.DisplayText = "登录充值/积分服务器..."
        RaiseEvent ShowVipForm("充值/积分", "充值/积分服务器...(20秒后超时.)", "", False)
        ErrMsg = myVip.VipFill(sMode, XsUse.Sc, XsUse.Skj, XsUse.Sky, sId, sPassword, Val(sJe), ptDz)
        ErrMsg = get_Vip_Check_Return(ErrMsg)
        Dim check_bz As String = ""
        check_bz = Mid(ErrMsg, 1, 3)
        ' A failure slip with OrderId is printed only when money was already taken by a mobile
        ' payment. For other modes a failure shows only in DisplayText.
        If UCase(check_bz) <> "OK:" And UCase(sPay_mode) = "3PAY" Then
            BakPrint_String = ""
            BakPrint_String = BakPrint_String & "【XX失败XX】【XX失败XX】【XX失败XX】" & vbCrLf
            BakPrint_String = BakPrint_String & "会员:" & mingId & "(" & sVip_Tel & ")" & vbCrLf
            BakPrint_String = BakPrint_String & "=================================" & vbCrLf
            BakPrint_String = BakPrint_String & "  门店:" & XsUse.Sc & vbCrLf
            BakPrint_String = BakPrint_String & "收款机:" & XsUse.Jqh & vbCrLf
            BakPrint_String = BakPrint_String & "收款员:" & XsUse.Sky & vbCrLf
            BakPrint_String = BakPrint_String & "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX" & vbCrLf
            BakPrint_String = BakPrint_String & "|   会员充值失败【XX错误XX】     |" & vbCrLf
            BakPrint_String = BakPrint_String & "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX" & vbCrLf
            BakPrint_String = BakPrint_String & "日结日期:" & XsUse.Ny & vbCrLf
            BakPrint_String = BakPrint_String & "退款码(od):" & OrderId & vbCrLf
            BakPrint_String = BakPrint_String & "支付方式:" & payType_name & vbCrLf
            BakPrint_String = BakPrint_String & "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX" & vbCrLf
            BakPrint_String = BakPrint_String & "注意:请将此票递交财务进行退款或者充值." & vbCrLf
            EscPrint.PrintData.printString(BakPrint_String)
            If smartOneLight.Tools.isTrue(retValue) Then smartOneLight.Tools.ShowMsg(BakPrint_String, "")
        End If
        ' The busy message closes only after any failure slip has been printed.
        RaiseEvent ShowVipForm("充值/积分", "正在登录充值/积分服务器...", "", True)
        Dim bJe, eJe, vJe As Decimal
        bJe = 0 : eJe = 0 : vJe = 0
        Dim sVipJe As String = ""
        Dim cz_code As String = ""
        ' This test is case-sensitive while the earlier one used UCase; for the literal "OK:" both
        ' give the same answer.
        If check_bz = "OK:" Then
            '下面准备打印
            If XsUse.isPrint Then
                ' Two copies are printed. The second is headed 备份打印 followed by the member name.
                For j = 1 To 2
                    BakPrint_String = ""
                    ' ReplaceExp is called to take out "OK:", and the rest is read as a comma list
                    ' of before, change, after and top-up code, so the reply must carry at least
                    ' four fields. For example, "OK:100,50,150,C9" gives bJe 100, eJe 50, vJe 150
                    ' and cz_code C9.
                    sVipJe = IxdeTroTools.ReplaceExp(ErrMsg, "OK:", "")
                    bJe = Val(sVipJe.Split(",")(0))
                    eJe = Val(sVipJe.Split(",")(1))
                    vJe = Val(sVipJe.Split(",")(2))
                    cz_code = sVipJe.Split(",")(3)
                    XsUse.DisplayText = "充值成功!"
                    '换行
                    For mj = 0 To 3
                        BakPrint_String = BakPrint_String & vbCrLf
                    Next
                    If j = 2 Then
                        BakPrint_String = BakPrint_String & "备份打印" & mingId & vbCrLf
                    End If
                    BakPrint_String = BakPrint_String & "会员:" & mingId & "(" & sVip_Tel & ")" & vbCrLf
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    BakPrint_String = BakPrint_String & "  门店:" & XsUse.Sc & vbCrLf
                    BakPrint_String = BakPrint_String & "收款机:" & XsUse.Jqh & vbCrLf
                    BakPrint_String = BakPrint_String & "收款员:" & XsUse.Sky & vbCrLf
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    ' sMode picks the labels for money, visits or points; any other mode prints no
                    ' figures. All three use the two-decimal format, so 5 visits prints as 5.00
                    ' and 1234.5 prints as 1234.50.
                    If sMode = "JE" Then
                        BakPrint_String = BakPrint_String & "充值前金额:" & Format(bJe, "########0.00") & vbCrLf
                        BakPrint_String = BakPrint_String & "本次充值额:" & Format(eJe, "########0.00") & vbCrLf
                        BakPrint_String = BakPrint_String & "充值后金额:" & Format(vJe, "########0.00") & vbCrLf
                    End If
                    If sMode = "CS" Then
                        BakPrint_String = BakPrint_String & "充值前次数:" & Format(bJe, "########0.00") & vbCrLf
                        BakPrint_String = BakPrint_String & "本次充值数:" & Format(eJe, "########0.00") & vbCrLf
                        BakPrint_String = BakPrint_String & "充值后次数:" & Format(vJe, "########0.00") & vbCrLf
                    End If
                    If sMode = "JF" Then
                        BakPrint_String = BakPrint_String & "   变更前积分:" & Format(bJe, "########0.00") & vbCrLf
                        BakPrint_String = BakPrint_String & "本次变更积分:" & Format(eJe, "########0.00") & vbCrLf
                        BakPrint_String = BakPrint_String & "   变更后积分:" & Format(vJe, "########0.00") & vbCrLf
                    End If
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    ' Date.Now.ToString follows the current culture, unlike the fixed yyyy-MM-dd
                    ' HH:mm:ss used on the payment-failure slip.
                    BakPrint_String = BakPrint_String & "打印时间:" & Date.Now.ToString & vbCrLf
                    BakPrint_String = BakPrint_String & "支付方式:" & payType_name & vbCrLf
                    BakPrint_String = BakPrint_String & "日结日期:" & XsUse.Ny & vbCrLf
                    ' OdCode is filled only by a mobile payment, so it prints empty for other pay
                    ' modes.
                    BakPrint_String = BakPrint_String & "   od码:" & OdCode & vbCrLf
                    BakPrint_String = BakPrint_String & "-----------------------------------------------" & vbCrLf
                    BakPrint_String = BakPrint_String & "  充值码:" & cz_code & vbCrLf
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    BakPrint_String = BakPrint_String & " 欢迎下次光临 " & vbCrLf
                    For mj = 0 To 3
                        BakPrint_String = BakPrint_String & vbCrLf
                    Next

                    EscPrint.PrintData.printString(BakPrint_String)
                    If smartOneLight.Tools.isTrue(retValue) Then smartOneLight.Tools.ShowMsg(BakPrint_String, "")
                Next
            End If
        Else
            ' The error is shown in DisplayText, and the same ErrMsg is still returned so the
            ' caller can act on it.
            XsUse.DisplayText = "(error) 充值出现问题  ！！" & ErrMsg
        End If

        Return ErrMsg
        Finally
            myVip.Dispose()
        End Try
    End Function

    '会员积分兑换--单据
    Public Function VipSubJfdh_Dj(sJfdh_Dj_Id As String) As String
        ' The redemption order is identified only by the tag "JFDH_DJ:" plus its id; no table data
        ' is sent.
        Dim vipJfdhType As String = "JFDH_DJ:" & sJfdh_Dj_Id
        Dim myvip As New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim mrc As String = ""
        RaiseEvent ShowVipForm("兑换", "提交积分兑换单据...(30秒后超时.)", "", False)
        mrc = myvip.VipSubJfDh(XsUse.Sc, XsUse.Skj, XsUse.Sky, XsUse.Ny, vipJfdhType, Nothing, Nothing)
        RaiseEvent ShowVipForm("兑换", "提交积分兑换单据...(30秒后超时.)", "", True)
        myvip.Dispose()
        Dim rClass As New smartOneLight.r_class
        ' r_class parses the reply into r_code, r_msg and named values. Anything other than an OK
        ' code shows the server message and returns it.
        rClass.setValue(mrc)
        If rClass.r_code <> "OK" Then
            MsgBox("服务器返回:" & rClass.r_msg)
            Return rClass.r_msg
        End If
        '下面准备打印
        If XsUse.isPrint Then
            ' Both copies print the text the server composed under print_string, unchanged, with
            ' no backup heading.
            For j = 1 To 2
                Dim BakPrint_String As String = ""
                XsUse.DisplayText = "积分兑换成功!"
                BakPrint_String = rClass.getValue("print_string")
                EscPrint.PrintData.printString(BakPrint_String)
            Next
        End If
        ' "OK" is returned whenever the server accepted the order, whether or not printing was
        ' enabled.
        Return "OK"
    End Function

    '会员积分兑换--单子--单据
    Public Function VipSubJfdh(mid As String, nVfq As Decimal, nUse As Decimal, nVfh As Decimal, dTab As DataTable) As String
        ' A fresh GUID serves as the request id and is printed as the query code, so a slip can be
        ' matched to the server record.
        Dim sNowId As String = Guid.NewGuid.ToString()
        Dim myvip As New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        ' ZipDataTable turns dTab into the byte payload sent with the request.
        Dim mydata As Byte() = ZipDataTable(dTab)
        Dim rc As String = ""
        RaiseEvent ShowVipForm("兑换", "提交会员兑换请求...(23秒后超时.)", "", False)
        rc = myvip.VipSubJfDh(XsUse.Sc, XsUse.Skj, XsUse.Sky, XsUse.Ny, sNowId, Nothing, mydata)
        ' Success is the exact reply "OK"; any other reply is returned unprinted.
        If rc = "OK" Then
            '下面准备打印
            If XsUse.isPrint Then
                For j = 1 To 2
                    Dim BakPrint_String As String = ""
                    XsUse.DisplayText = "积分兑换成功!"
                    '换行
                    For mj = 0 To 3
                        BakPrint_String = BakPrint_String & vbCrLf
                    Next
                    If j = 2 Then
                        BakPrint_String = BakPrint_String & "备份打印" & vbCrLf
                        BakPrint_String = BakPrint_String & "会员:" & mid & vbCrLf
                    Else
                        BakPrint_String = BakPrint_String & "会员:" & mid & vbCrLf
                    End If
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    BakPrint_String = BakPrint_String & "  门店:" & XsUse.Sc & vbCrLf
                    BakPrint_String = BakPrint_String & "收款机:" & XsUse.Jqh & vbCrLf
                    BakPrint_String = BakPrint_String & "收款员:" & XsUse.Sky & vbCrLf
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    ' The three point figures are the caller's arguments, not server values, so
                    ' the slip shows whatever was passed in.
                    BakPrint_String = BakPrint_String & "兑换前剩余积分:" & Format(nVfq, "########0.00") & vbCrLf
                    BakPrint_String = BakPrint_String & "  兑换扣减积分:" & Format(nUse, "########0.00") & vbCrLf
                    BakPrint_String = BakPrint_String & "  卡内剩余积分:" & Format(nVfh, "########0.00") & vbCrLf
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    BakPrint_String = BakPrint_String & "打印时间:" & Date.Now.ToString & vbCrLf
                    BakPrint_String = BakPrint_String & "          查询码          " & vbCrLf
                    BakPrint_String = BakPrint_String & sNowId & vbCrLf
                    BakPrint_String = BakPrint_String & "===========================" & vbCrLf
                    BakPrint_String = BakPrint_String & " 欢迎下次光临 " & vbCrLf
                    For mj = 0 To 3
                        BakPrint_String = BakPrint_String & vbCrLf
                    Next
                    EscPrint.PrintData.printString(BakPrint_String)
                Next
            End If
        End If
        RaiseEvent ShowVipForm("兑换", "提交会员兑换请求...(23秒后超时.)", "", True)
        Return rc
    End Function

    '会员兑换
    Public Function VipJfdh(sVipIdShow As String) As DataSet
        Dim sVipId As String = ""
        ' A blank id makes GetVipId("SEEK") ask for a card. Element 1 equal to "TEL" means
        ' phone-number mode, which cannot redeem points, and element 2 holds the member id.
        If sVipIdShow.Trim = "" Then
            Dim VipIdInfo() As String
            VipIdInfo = GetVipId("SEEK")
            If VipIdInfo(1) = "TEL" Then
                RaiseEvent ShowVipFormFix("兑换", "对不起!使用电话号码模式不能兑换积分", "", False)
                Return Nothing
            End If
            sVipId = VipIdInfo(2)
        Else
            sVipId = sVipIdShow
        End If
        ' A blank id returns Nothing without contacting the server.
        If sVipId.Trim = "" Then Return Nothing
        Dim myvip As New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim RetDataByte() As Byte
        RaiseEvent ShowVipForm("兑换", "会员兑换服务...(20秒后超时.)", "", False)
        RetDataByte = myvip.VipJfDh("", XsUse.Sc, XsUse.Skj, XsUse.Sky, sVipId, "", -1, "")
        ' An error reply disposes the client, closes the busy message and returns Nothing before
        ' any unpacking.
        If isError(RetDataByte) = True Then
            myvip.Dispose()
            RaiseEvent ShowVipForm("兑换", "会员兑换服务...(20秒后超时.)", "", True)
            Return Nothing
        End If
        RaiseEvent ShowVipForm("兑换", "会员兑换服务...(20秒后超时.)", "", True)
        Dim GetDS As DataSet = Nothing
        Try
            ' GetZipSDataSet unpacks the reply. A failure is logged and shown, and Nothing is
            ' returned; the Finally disposes the client on the success return as well.
            GetDS = myvip.GetZipSDataSet(RetDataByte)
            Return GetDS
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        Finally
            If myvip IsNot Nothing Then myvip.Dispose()
        End Try
        Return Nothing
    End Function

End Class
