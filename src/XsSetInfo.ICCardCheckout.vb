Imports useok = YL_Face_Pay.YL_Face_Pay
Imports useincard = YL_Face_Pay.ICLibUse
Imports useparaInfo = ParaInfoClass.ParaInfoClass
Imports usepara = ParaInfoClass.ParaInfoClass.ParaClass
Imports useParaItem = ParaInfoClass.ParaInfoClass.ParaItemClass

Imports useprocBase = ProcInfoClass.ProcInfoClass.ProcInfoBaseClass
Imports useprocPara = ProcInfoClass.ProcInfoClass.ProcParaClass
Imports useprocParaItem = ProcInfoClass.ProcInfoClass.ProcParaItem
Imports usemodebase = ProcInfoClass.ProcInfoClass.ModeClass
Imports usemodeItem = ProcInfoClass.ProcInfoClass.ModeItemClass

Imports usefunitem = ProcInfoClass.ProcInfoClass.FunItemClass
Imports usefun = ProcInfoClass.ProcInfoClass.FunClass
Imports TableSubInfo = seaPosTableInfo.TableSubInfo

Imports XiaoFei_Info = seaPosTableInfo.xsxfInfo
Imports XsZk_Info = seaPosTableInfo.xszkInfo
Imports XsXj_Info = seaPosTableInfo.xsxjInfo
Imports xsfk_Info = seaPosTableInfo.xsfkInfo
Imports Xs_Info = seaPosTableInfo.xsInfo
Imports UseTools = smartOneLight.Tools
Imports VipCard_Info

Imports UseEsc = Esc_Print.PrintClass
Imports tableVip = seaPosTableInfo.vipglkInfo
Imports UseIniFile = IniGale.IniGale

Imports UseWs = GetWcfDataSet.AccWcfData
Imports UseEn = EnDe.Des3EnCrypt
Imports useTonlinkPay = TonLinkPay.BaseDataClass
Imports useCMB_Pay = CMB_Pay.BaseDataClass
Imports notYlPay = CMB_Pay
Imports useYlPay = YLPay.YlPayBaseClass
Imports useAliPay = Alipay_Class_V2.BaseDateClass
Imports WxPay = WeiXinPayClass.BaseDateClass

Imports seawcf = Seapos_WEB_Api_Class.ApiClass
Imports useVipWebApi = WanJiKA_Class.BaseDateClass

Imports JsonHelper = JsonClass.JsonHelperClass

Imports Ent = seaPosTableInfo.EntTableInfo
Imports useEntWcf = Seapos_WEB_Api_Class.ApiEntClass


Imports UseZipDb = ZipDbClass.DataZip
Imports UseDbFactory = DbFactory.DbFactory
Partial Public Class XsSetInfo
    Implements IDisposable

#Disable Warning IDE1006 ' 命名样式
#Enable Warning IDE1006 ' 命名样式


    '显示vip

    ''' <summary>
    ''' Tops up a card in four steps. It confirms with a one-value server query that the card id is
    ''' registered, then checks the id with check_ICIdOk, then has the server record the top-up
    ''' through VipFill, and only then writes the card with Fill_IC_Card. Because the server records
    ''' the top-up before the card is written, a failed card write prints an error slip saying the
    ''' server already holds the record. On success it returns the server reply; in every other case
    ''' it returns error text.
    ''' </summary>
    Public Function VipICFill(ByVal sMode As String, ByVal oIC As ICCard_APP.ICProperty, sPassword As String, ByVal sJe As String) As String

        If oIC Is Nothing Then
            Return "没有检测到IC卡!!"
        End If
        ' A card object already marked as filled returns before the server is asked, so a
        ' repeated call records no second top-up there nor on the card.
        If oIC.is_Fill_Ok Then
            Return "本卡本次已经充值成功!!已经重复操作!!"
        End If
        Dim Rel As String = ""
        Dim ReValue As String = ""
        ' nFQ and nF are passed to Fill_IC_Card and printed as the before and after values. nFH
        ' starts as the requested amount and is later replaced by a field of the server reply.
        Dim nFQ, nF, nFH As Decimal
        nFQ = 0
        nF = 0
        nFH = 0

        Dim sVipId As String = ""
        Dim sVipMid As String = ""
        Dim sOnlyid As String = ""
        Dim sNewJe As String = ""
        Dim msg As String = ""

        sVipId = oIC.vipInfo.vipId
        sVipMid = oIC.vipInfo.vipMid

        Dim dWsUser As UseWs = New UseWs(XsUse.Para.WcfSetupFile)
        Dim sTagName As String = ""
        Try
            RaiseEvent ShowVipForm("充值/积分", "正在请求服务器验证IC卡.(20秒后超时.)", "", False)
            ' Single quotes in the id are doubled so the id stays one literal inside the query. A
            ' Nothing result is reported as a connection error, and any result other than "Y" as
            ' an unregistered card.
            sTagName = dWsUser.RunOneOnev2("select top 1 'Y' from card where id='" & Replace(sVipId, "'", "''") & "'", "V")
            If (sTagName Is Nothing) Then
                Return "【" & sVipMid & "】 在连接服务器时出现错误!!"
            End If
            If Not sTagName = "Y" Then
                Return "【" & sVipMid & "】 在服务器上没有注册!!"
            End If
        Catch ex As Exception
            ' On any exception the wait form is closed with the True flag, and the message is
            ' returned with the prefix "Error:".
            RaiseEvent ShowVipForm("充值/积分", "正在登录充值/积分服务器...", "", True)
            Return ("Error:" & ex.Message)
        End Try
        ' The card id check runs only after the server has confirmed registration. Any result
        ' other than "OK" is passed straight back to the caller.
        Rel = check_ICIdOk(oIC)
        If Not Rel = "OK" Then
            Return (Rel)
        End If
        XsUse.DisplayText = "登录充值/积分服务器..."
        Try
            '充值
            Try
                RaiseEvent ShowVipForm("充值/积分", "正在将充值记录保存到服务器中...(20秒后超时.)", "", False)
                ' Val turns the amount text into a number and stops at the first character that is
                ' not numeric, so text such as "abc" becomes 0. If VipFill throws, the reply
                ' becomes "NZ", which is later reported as an authentication failure.
                ReValue = dWsUser.VipFill(sMode, XsUse.Sc, XsUse.Skj, XsUse.Sky, sVipId, sPassword, Val(sJe), XsUse.Ny)
            Catch ex As Exception
                ReValue = "NZ"
                UseTools.ShowErr(ex, "")
            End Try
        Finally
            ' This runs whether VipFill returned or threw, so the wait message is always closed
            ' before the reply is checked.
            RaiseEvent ShowVipForm("充值/积分", "正在登录充值/积分服务器...", "", True)
        End Try

        Dim sSeg As String = ""
        ' Only a reply that starts with "OK:" counts as success. Every other reply is returned as
        ' it is, except "NZ", which is first swapped for the authentication-failure text.
        sSeg = Mid(ReValue, 1, 3)
        If Not sSeg = "OK:" Then
            If ReValue = "NZ" Then
                ReValue = "安全认证失败!!"
            End If
            Return (ReValue)
        End If
        If ReValue = "NODOG" Then

            XsUse.DisplayText = "(error) Vip 安全设备验证错误！！"
            Return (ReValue)
        End If

        If ReValue = "NZ" Then

            XsUse.DisplayText = "(error) Vip服务器 没有发现安全认证码！！"
            Return (ReValue)
        End If
        If ReValue = "D" Then
            XsUse.DisplayText = "(error) Vip服务器 安全设备未注册！！"
            Return (ReValue)
        End If
        If ReValue = "X" Then
            XsUse.DisplayText = "(error) Vip服务器 安全设备已经停用！！"
            Return (ReValue)
        End If

        If sSeg = "OK:" Then
            nFH = Val(sJe)
            ' At this point the server reply has not been parsed, so the slip prints an empty
            ' query code and the requested amount. Mode "FILL" picks the "no card detected or user
            ' cancelled" heading.
            If Not Fill_IC_Card(sMode, oIC, Val(sJe), nFQ, nF) Then
                PrintFillError("", nFQ, nFH, "FILL", "用户终止或读卡错误")
                Return "充值错误！！"
            End If


            ' The loop runs exactly twice. Pass 1 prints the plain receipt, and pass 2 adds the
            ' backup-print line with the member number.
            If XsUse.isPrint() Then
                Dim showLan As Integer = 1
                Do
                    msg = ""

                    ' Once "OK:" is removed, the reply is split on commas: field 1 becomes the
                    ' printed top-up amount and field 3 the query code. For example,
                    ' "OK:a,50,b,Q1" gives nFH = 50 and sOnlyid = "Q1".
                    sNewJe = IxdeTroTools.ReplaceExp(ReValue, "OK:", "")
                    nFH = Val(sNewJe.Split(",")(1))
                    sOnlyid = sNewJe.Split(",")(3)
                    XsUse.DisplayText = "充值成功!"

                    For i As Integer = 0 To 3
                        msg = msg & vbCrLf
                    Next
                    If showLan = 2 Then
                        msg = msg & "备份打印" & sVipMid & vbCrLf
                    End If
                    msg = msg & "会员:" & sVipMid & vbCrLf
                    msg = msg & "===========================" & vbCrLf
                    msg = msg & "  门店:" & XsUse.Sc & vbCrLf
                    msg = msg & "收款机:" & XsUse.Jqh & vbCrLf
                    msg = msg & "收款员:" & XsUse.Sky & vbCrLf
                    msg = msg & "===========================" & vbCrLf
                    ' sMode picks the labels: "JE" for money, "CS" for counts, "JF" for points.
                    ' Any other mode prints no before/change/after block.
                    If sMode = "JE" Then
                        msg = msg & "充值前金额:" & Format(nFQ, "########0.00") & vbCrLf
                        msg = msg & "本次充值额:" & Format(nFH, "########0.00") & vbCrLf
                        msg = msg & "充值后金额:" & Format(nF, "########0.00") & vbCrLf
                    End If
                    If sMode = "CS" Then
                        msg = msg & "充值前次数:" & Format(nFQ, "########0.00") & vbCrLf
                        msg = msg & "本次充值数:" & Format(nFH, "########0.00") & vbCrLf
                        msg = msg & "充值后次数:" & Format(nF, "########0.00") & vbCrLf
                    End If
                    If sMode = "JF" Then
                        msg = msg & "   变更前积分:" & Format(nFQ, "########0.00") & vbCrLf
                        msg = msg & "本次变更积分:" & Format(nFH, "########0.00") & vbCrLf
                        msg = msg & "   变更后积分:" & Format(nF, "########0.00") & vbCrLf
                    End If
                    msg = msg & "===========================" & vbCrLf
                    msg = msg & "打印时间:" & Date.Now.ToString() & vbCrLf
                    msg = msg & "  查询码" & vbCrLf
                    msg = msg & "-----------------------------------------------" & vbCrLf
                    msg = msg & "  " & sOnlyid & vbCrLf

                    msg = msg & "===========================" & vbCrLf
                    msg = msg & " 欢迎下次光临 " & vbCrLf
                    For i As Integer = 0 To 3
                        msg = msg & vbCrLf
                    Next
                    EscPrint.PrintData.printString(msg)
                    showLan += 1
                Loop While showLan <= 2
            End If
            ' When printing is turned off, the method still returns the server reply as success.
            Return (ReValue)
        End If
        XsUse.DisplayText = "(error) 充值出现问题  ！！"
        Return (ReValue)

    End Function


    ''' <summary>
    ''' Builds an error slip framed by lines of x's. sErrorMode "ERR" picks the card-read-error
    ''' heading, and any other value picks the timeout/cancel heading. sShow is repeated six times
    ''' (0 To 5). nF is printed as this top-up's amount. The after-balance is stated as unknown, and
    ''' the slip tells staff to check with F11. It is printed only when isPrint is true.
    ''' </summary>
    Private Sub PrintFillError(ByVal sOnlyid As String, ByVal nFQ As Decimal, ByVal nF As Decimal, sErrorMode As String, ByVal sShow As String)
        Dim msg As String = ""
        msg = msg & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbCrLf
        msg = msg & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbCrLf
        msg = msg & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbCrLf
        If (sErrorMode = "ERR") Then
            msg = msg & "【IC卡读卡出错】! " & vbCrLf
        Else
            msg = msg & "【长时间没有检测到卡,或用户取消】! " & vbCrLf
        End If

        For ik As Integer = 0 To 5
            msg = msg + sShow + vbCrLf
        Next
        msg = msg & "IC卡【充值失败!】! " & vbCrLf
        msg = msg & "【服务器 已经记录充值】" & vbCrLf

        msg = msg & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbCrLf
        msg = msg & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbCrLf
        msg = msg & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbCrLf
        msg = msg & "===========================" & vbCrLf
        msg = msg & "打印时间:" & Date.Now.ToString() & vbCrLf
        msg = msg & "  查询码" & vbCrLf
        msg = msg & "-----------------------------------------------" & vbCrLf
        msg = msg & "   " & sOnlyid & vbCrLf

        msg = msg & "===========================" & vbCrLf
        msg = msg & "  门店:" & XsUse.Sc & vbCrLf
        msg = msg & "收款机:" & XsUse.Jqh & vbCrLf
        msg = msg & "收款员:" & XsUse.Sky & vbCrLf
        msg = msg & "===========================" & vbCrLf
        msg = msg & "充值前金额:" & Format(nFQ, "########0.00") & vbCrLf
        msg = msg & "本次充值额:" & Format(nF, "########0.00") & vbCrLf
        msg = msg & "充值后金额:因为充值发生错误因此无法确认" & vbCrLf

        msg = msg & "请再按F11进行查询" & vbCrLf

        msg = msg & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbCrLf
        If XsUse.isPrint Then
            EscPrint.PrintData.printString(msg)
        End If

    End Sub

    ''' <summary>
    ''' 扫描ic
    ''' </summary>
    ''' <param name="dShowMsgbox"></param>
    ''' <param name="onewIcCard"></param>
    ''' <returns></returns>
    Public Function ScanIC_Card(ByVal onewIcCard As ICCard_APP.ICProperty, Optional ByVal dShowMsgbox As Boolean = True) As Boolean
        ' Opens the scan dialog modally in read mode, with checkICCard_StateOk as its state
        ' callback. The caller's ICProperty is handed to the dialog as TempIC_Property so the read
        ' can fill it. The result is True only when the dialog closes with OK and getIcState
        ' reports Success.
        Dim oScan As ICCard_APP.frmScanICCard
        oScan = New ICCard_APP.frmScanICCard(New ICCard_APP.frmScanICCard.D_CheckICState(AddressOf checkICCard_StateOk))
        ' Enum.Parse maps the configured type text to E_ICType. Text that names no member throws
        ' an exception here.
        oScan.ICType = [Enum].Parse(GetType(ICCard_APP.E_ICType), XsUse.Para.ICCardType.Value)
        oScan._ShowMsgBox = dShowMsgbox
        oScan._CancKey = XsUse._CancKey
        oScan.IC_Work_Type = ICCard_APP.frmScanICCard.E_ICWorkType.Read
        oScan.ICMaker.TempIC_Property = onewIcCard
        oScan.sPassword = XsUse.Para.ICCardPassword.Value
        ' The port number comes from text such as "com3": it is uppercased to "COM3", "COM" is
        ' removed, and Val of "3" gives 3.
        oScan.nPort = Val(Replace(UCase(XsUse.Para.ICCardPort.Value), "COM", ""))

        oScan.CompanyID = XsUse.Para.ICCardQyId.Value

        oScan.ShowDialog()
        Try
            If Not (oScan.DialogResult = Windows.Forms.DialogResult.OK) Then
                XsUse.DisplayText = "没有正确的识别IC卡"
                Return False
            End If
            If onewIcCard Is Nothing Then
                XsUse.DisplayText = "IC数据不正确."

                Return False
            End If
            Dim ret = onewIcCard.getIcState
            If ret = ICCard_APP.ICProperty.E_IcNotUse.Success Then
                Return True
            End If
            ' Any state other than Success is shown by its enum name. Clearing the parameter
            ' changes only this method's copy of the reference, so the caller still holds the
            ' object and has to rely on the False result.
            RaiseEvent ShowVipFormFix("IC卡会员", "此IC卡:" & ret.ToString, "", False)
            XsUse.DisplayText = "此IC卡:" & ret.ToString
            onewIcCard = Nothing
            Return False
        Catch ex As Exception
            UseTools.ShowErr(ex, "")
        Finally
            oScan?.Dispose()
        End Try
        ' Reached only after an exception. Execution then leaves the function with no Return, so
        ' it gives the default value False.
        XsUse.DisplayText = "ic卡读取错误"
    End Function

    ''' <summary>
    ''' 积分计算
    ''' </summary>
    ''' <param name="oIC"></param>
    Public Sub JsIC_JF(ByVal oIC As ICCard_APP.ICProperty)
        ' Computes loyalty figures for a member card. TotalJe adds the sale amounts of items whose
        ' ifdel is "N", plus every whole-order discount amount zkje, and only when the card earns
        ' points. nTotalJf adds each item's IC_DPBFBZK state value plus the same zkje amounts, and
        ' only when the card has discounting. The flags and rates come from Xs_IC_Card, but the
        ' results are written to oIC.
        If oIC Is Nothing Then
            Exit Sub
        End If
        If Not oIC.VipGm.vipIf_Hy Then
            Exit Sub
        End If

        Dim nValue As Decimal = 0
        Dim TotalJe As Decimal = 0
        Dim nTotalJf As Decimal = 0

        Dim dMState As M_SaleStateItem = Nothing
        '积分
        Dim bJf As Boolean = False
        '打折
        Dim bDz As Boolean = False

        ' Both flags are read from the held card on every pass, so bJf and bDz become true as soon
        ' as the loop runs once.
        For Each oitem In XsItems
            If Xs_IC_Card.VipHy.Hy_info_ifJf Then '会员'积分
                bJf = True
                If oitem.Sc0.ifdel.value.ToString = "N" Then '不能删除过的
                    TotalJe += oitem.Xs.xsje.value '参与积分的金额的运算
                End If
            End If
            If Xs_IC_Card.VipGm.vipIf_Dc Then
                bDz = True
                dMState = oitem.State.GetMStateById(XsItemState.IC_DPBFBZK)
                If Not dMState Is Nothing Then
                    nTotalJf += dMState.Value.ToString
                End If
            End If
        Next
        If bJf Then
            For Each oitem In XjZkItems
                TotalJe += oitem.XjZk.zkje.value '减去整单打折
            Next
        End If
        If bDz Then
            For Each oitem In XjZkItems
                nTotalJf += oitem.XjZk.zkje.value '减去整单打折
            Next

        End If


        ' Points = Fix(TotalJe / nJfSale) * nJfDs, so partial units earn nothing. For example, 257
        ' spent at 100 per unit and 2 points per unit gives Fix(2.57) = 2 units, which is 4
        ' points. A rate of 0 or less gives 0 points and avoids dividing by zero.
        If Xs_IC_Card.VipHy.Hy_Info_nJfSale > 0 Then
            nValue = Fix(TotalJe / Xs_IC_Card.VipHy.Hy_Info_nJfSale) * Xs_IC_Card.VipHy.Hy_Info_nJfDs '向下取整
        Else
            nValue = 0
        End If
        ' JfBs is always set to 1. ZkJe receives the discount total, and TotalXfje the whole sale
        ' total from Hjje.
        oIC.JfBs = 1
        oIC.JfDs = nValue
        oIC.JfXfJe = TotalJe '记录消费金额
        oIC.ZkJe = nTotalJf
        oIC.TotalXfje = Hjje(HjMode.XS) '记录消费金额
    End Sub

    ''' <summary>
    ''' 结钱账
    ''' </summary>
    ''' <returns></returns>
    Public Function JZ_IC_Card(ByVal oIC As ICCard_APP.ICProperty) As Boolean
        ' Returns True at once for a card without the cash function. Otherwise it recalculates
        ' totals and finds the shortfall, sale total minus payments, then charges the smaller of
        ' that shortfall and the card balance. For example, a total of 120 with 50 paid leaves 70
        ' owing: a balance of 40 gives a charge of 40, and a balance of 100 gives a charge of 70.
        If Not oIC.VipGm.vipIf_Cash Then Return True
        JsXsHj()
        Dim nXsHj As Decimal = 0
        Dim nFkje As Decimal = 0
        Dim nYeJe As Decimal = 0
        nXsHj = Hjje(HjMode.XS)
        '--计算服务台  付款金额

        nFkje = GetFkje()

        ' A negative sale total skips the "already covered" exit. nYeJe is then negative, and with
        ' a positive balance that negative amount is what is passed on.
        If nXsHj < 0 Then
        ElseIf nFkje >= nXsHj Then
            XsUse.DisplayText = "付款金额已经足够"
            Return True
        End If

        '单张卡的金额
        nYeJe = nXsHj - nFkje
        '----- 找出第一张卡的余额并扣除
        Dim XFSyje As Decimal = oIC.XFSyje

        ' A balance of zero or less returns False and adds no payment row.
        If XFSyje <= 0 Then
            XsUse.DisplayText = "本卡内金额为0!"
            Return False
        End If
        '扣除金额
        Dim nJianJe As Decimal = 0

        If XFSyje < nYeJe Then
            '如果本卡内余额 小于  缺少的金额  则全部抵扣
            nJianJe = XFSyje
        Else
            '如果本卡内余额 大于 或 等于 缺少的金额  则只扣减 缺少的金额  付款结束
            nJianJe = nYeJe
        End If
        Add_One_ICJZ(oIC, nJianJe)
        ' This returns True after the call, even when Add_One_ICJZ refuses to add a duplicate row.
        Return True
    End Function


    ''' <summary>
    ''' Adds the card payment row. Only one row with fkid "IC" may exist per sale; the match ignores
    ''' case, and a second attempt shows a notice and adds nothing. SetXsFkInfo completes the record
    ''' before it is attached and added. The add and its event happen inside a CHANGE begin/end
    ''' pair.
    ''' </summary>
    Public Sub Add_One_ICJZ(ByVal oIC As ICCard_APP.ICProperty, ByVal nJe As Decimal)
        Dim oBaseFk As xsfk_Info
        Dim oBaseFkItem As XsfkItemInfo

        '判断单号是否已经存在

        For Each oBaseFkItem In XsFkItems
            If UCase(oBaseFkItem.Xsfk.fkid.value) = "IC" Then
                RaiseEvent ShowVipFormFix("IC卡会员", "【" & oIC.vipInfo.vipMid.Trim & "】 此IC卡已经使用过!!", "", False)
                XsUse.DisplayText = "【" & oIC.vipInfo.vipMid.Trim & "】 此IC卡已经使用过!!"
                Exit Sub
            End If
        Next

        oBaseFk = New xsfk_Info
        oBaseFkItem = New XsfkItemInfo
        XsFkBeginChange("CHANGE")

        oBaseFk.fkid.value = "IC"
        oBaseFk.fkfs.value = "IC卡支付"
        oBaseFk.vipsx.value = "I"  '销售自动会员
        oBaseFk.vip.value = oIC.vipInfo.vipId
        oBaseFk.fkxx.value = oIC.vipInfo.vipMc
        oBaseFk.fkje.value = Val(nJe)
        oBaseFkItem.IC_Card_Property = oIC
        SetXsFkInfo(oBaseFk)
        oBaseFkItem.Xsfk = oBaseFk
        XsFkItems.Add(oBaseFkItem)
        RaiseEvent XsFkItemAdded(oBaseFkItem)
        XsFkEndChange("CHANGE")
        XsUse.DisplayText = "IC 卡支付" & oIC.vipInfo.vipMc
    End Sub

    ''' <summary>
    ''' Works only in checkout mode and only when a card type is configured. If payments already
    ''' cover the total, it does nothing. A card already held is charged without a scan. Otherwise a
    ''' fresh ICProperty is scanned, and on success it becomes Xs_IC_Card, turns on IC_Card_Mode and
    ''' is charged. A failed scan leaves Xs_IC_Card unchanged.
    ''' </summary>
    Public Sub ICCard_Sale_Jz()
        '自动判断是否为结帐模式
        If Not XsMode = UiMode.JzMode Then
            Exit Sub
        End If
        If XsUse.Para.ICCardType.Value = "不启用" Then
            ShowFormFix("IC卡", "没有启用IC不能使用【IC卡结账】功能", "", False)
            Exit Sub
        End If


        JsXsHj()
        Dim nXsHj As Decimal = 0
        Dim nFkje As Decimal = 0
        Dim nYeJe As Decimal = 0
        nXsHj = Hjje(HjMode.XS)

        nFkje = GetFkje()

        ' Unlike JZ_IC_Card, this check treats a negative total as covered, because any payment of
        ' 0 or more is at least that total.
        If nFkje >= nXsHj Then
            XsUse.DisplayText = "付款金额已经足够"
            Exit Sub
        End If
        If Xs_IC_Card Is Nothing = False Then
            JZ_IC_Card(Xs_IC_Card)
            Exit Sub
        End If

        Dim oNewWIc As ICCard_APP.ICProperty = Nothing
        oNewWIc = New ICCard_APP.ICProperty
        If Not ScanIC_Card(oNewWIc) Then
            oNewWIc = Nothing
        Else
            Xs_IC_Card = oNewWIc
            XsUse.IC_Card_Mode = True
            MakeDebugVipInfo(oNewWIc)
            JZ_IC_Card(Xs_IC_Card)
        End If


    End Sub
    ''' <summary>
    ''' Reports the held card's point rate through the ByRef arguments: nJe is the spend per unit
    ''' and nJf the points per unit. It returns False and leaves both arguments untouched when there
    ''' is no card, the card is not a member card, or the card earns no points.
    ''' </summary>
    Public Function isICJF(ByRef nJe As Decimal, ByRef nJf As Decimal) As Boolean

        If Xs_IC_Card Is Nothing Then
            Return False
        End If
        If Xs_IC_Card.VipGm.vipIf_Hy = False Then
            Return False
        End If
        If Xs_IC_Card.VipHy.Hy_info_ifJf = False Then
            Return False
        End If
        nJe = Xs_IC_Card.VipHy.Hy_Info_nJfSale
        nJf = Xs_IC_Card.VipHy.Hy_Info_nJfDs
        Return True
    End Function
    Private Sub MakeDebugVipInfo(ByVal onewIcCard As ICCard_APP.ICProperty)
    End Sub


#Region "升级"
    ''' <summary>
    ''' Scans without message boxes. A successful scan means a normal card, so a "no upgrade needed"
    ''' notice is shown, unless _LastState is 升级过, in which case it returns silently. A failed scan
    ''' opens the upgrade dialog only when _LastState is OK, meaning the card read succeeded but its
    ''' state check did not.
    ''' </summary>
    Public Sub OtherM1_Update()
        If XsUse.Para.ICCardType.Value = "不启用" Then
            ShowFormFix("IC卡", "没有启用IC不能使用【升级功能】功能", "", False)
            Exit Sub
        End If
        Dim oNewIc As ICCard_APP.ICProperty = Nothing
        oNewIc = New ICCard_APP.ICProperty
        If ScanIC_Card(oNewIc, False) Then
            If oNewIc._LastState = ICCard_APP.ICProperty.E_ReturnIsOK.升级过 Then
                Return
            End If
            ShowFormFix("IC卡升级", "此IC卡不需要升级" & vbCrLf & "如果【卡号输入错误】请【交于公司】处理" & vbCrLf & "卡号:" & oNewIc.vipInfo.vipId, "", False)

            Exit Sub
        End If
        If oNewIc._LastState = ICCard_APP.ICProperty.E_ReturnIsOK.升级过 Then
            Return
        End If
        If oNewIc._LastState <> ICCard_APP.ICProperty.E_ReturnIsOK.OK Then
            Return
        End If


        ' The dialog reports a finished conversion through UpdateOtherM1 and uses the same reader
        ' settings as scanning. The wait message is closed before ShowDialog and again in Finally.
        Try
            RaiseEvent ShowVipForm("升级IC卡", "正在启动升级程序M1", "", False)
            Dim frmA As New ICCard_APP.frm_Update_OtherM1
            frmA.d_ConvertOK = AddressOf UpdateOtherM1
            frmA.ICType = [Enum].Parse(GetType(ICCard_APP.E_ICType), XsUse.Para.ICCardType.Value)
            frmA.sPassword = XsUse.Para.ICCardPassword.Value

            frmA.nPort = Val(Replace(UCase(XsUse.Para.ICCardPort.Value), "COM", ""))

            frmA.CompanyID = XsUse.Para.ICCardQyId.Value

            RaiseEvent ShowVipForm("升级IC卡", "正在启动升级程序M1", "", True)
            frmA.ShowDialog()
        Catch ex As Exception
            UseTools.ShowErr(ex, "")
        Finally
            RaiseEvent ShowVipForm("升级IC卡", "正在启动升级程序M1", "", True)
        End Try

    End Sub

    ''' <summary>
    ''' Records an upgrade in XsVipSub_u. Each {name} placeholder in the template is replaced
    ''' through ReplaceExp. Text values have their single quotes doubled, while je, je1 and je2 go
    ''' in unquoted as numbers taken from the card balance and total points. The row gets a new GUID
    ''' as onlyid and the time as HH:mm:ss. The returned text goes back to the upgrade dialog: "OK"
    ''' or an error message.
    ''' </summary>
    Private Function UpdateOtherM1(ByVal oIC As ICCard_APP.ICProperty) As String
        If oIC Is Nothing Then
            Return ("没有发现卡实例")
        End If
        Dim sOnlyid As String = System.Guid.NewGuid.ToString
        Dim sNowTime As String = Format(Date.Now, "HH:mm:ss")

        Dim sSeg As String = ""
        Dim str2 As String = ""

        Try
            sSeg = "insert  into XsVipSub_u([mode],[tag],[ywgroupid],[vipid],[bz],[sc],[ny],[ctime],[lsh],[jqh],[sky],[viptype],[ywlistid],[je],[je1],[je2],[chgdate],[chgtime],[onlyid]) values "
            sSeg = sSeg & "('{mode}','{tag}','{ywgroupid}','{vipid}','{bz}','{sc}','{ny}','{ctime}','{lsh}','{jqh}','{sky}','{viptype}','{ywlistid}',{je},{je1},{je2},'{chgdate}','{chgtime}','{onlyid}')"
            str2 = sSeg
            str2 = IxdeTroTools.ReplaceExp(str2, "{ywgroupid}", "IC")
            str2 = IxdeTroTools.ReplaceExp(str2, "{mode}", "UP")
            str2 = IxdeTroTools.ReplaceExp(str2, "{tag}", "I")
            str2 = IxdeTroTools.ReplaceExp(str2, "{vipid}", If(oIC.vipInfo.vipId, "").Replace("'", "''"))
            str2 = IxdeTroTools.ReplaceExp(str2, "{bz}", "IC")
            str2 = IxdeTroTools.ReplaceExp(str2, "{sc}", If(XsUse.Sc, "").Replace("'", "''"))
            str2 = IxdeTroTools.ReplaceExp(str2, "{ny}", If(XsUse.Ny, "").Replace("'", "''"))
            str2 = IxdeTroTools.ReplaceExp(str2, "{ctime}", sNowTime)
            str2 = IxdeTroTools.ReplaceExp(str2, "{lsh}", If(XsUse.Lsh, "").Replace("'", "''"))
            str2 = IxdeTroTools.ReplaceExp(str2, "{jqh}", If(XsUse.Jqh, "").Replace("'", "''"))
            str2 = IxdeTroTools.ReplaceExp(str2, "{sky}", If(XsUse.Sky, "").Replace("'", "''"))
            str2 = IxdeTroTools.ReplaceExp(str2, "{onlyid}", sOnlyid)
            ' chgdate and chgtime receive the literal words CHGDATE and CHGTIME rather than real
            ' values.
            str2 = IxdeTroTools.ReplaceExp(str2, "{chgdate}", "CHGDATE")
            str2 = IxdeTroTools.ReplaceExp(str2, "{chgtime}", "CHGTIME")
            str2 = IxdeTroTools.ReplaceExp(str2, "{onlyid}", sOnlyid)

            str2 = IxdeTroTools.ReplaceExp(str2, "{viptype}", "升级M1")

            str2 = IxdeTroTools.ReplaceExp(str2, "{ywlistid}", "升级提示")


            str2 = IxdeTroTools.ReplaceExp(str2, "{je}", oIC.VipCash.Cash_data_Syje.ToString)
            str2 = IxdeTroTools.ReplaceExp(str2, "{je1}", oIC.VipHy.Hy_data_TotalJf.ToString)
            str2 = IxdeTroTools.ReplaceExp(str2, "{je2}", "0.00")
            '写入内网
            AccXs.SetMode(1)
            AccXs.RunSqlIud(str2)
            AccXs.SetMode(2)
            AccXs.RunSqlIud(str2)
            Return "OK"

        Catch ex As Exception
            UseTools.ShowErr(ex, "")
            Return "保存升级信息出现错误!!"
        End Try

    End Function


    ''' <summary>
    ''' Opens the old-card conversion dialog with Update4442Ok as its callback and the same reader
    ''' settings as scanning, with no card-type check first. Exceptions are caught and shown
    ''' through ShowErr, and Finally still closes the wait message.
    ''' </summary>
    Public Sub Old4442_Update()
        Try
            RaiseEvent ShowVipForm("升级IC卡", "正在启动升级程序", "", False)
            Dim frmAA As New ICCard_APP.frmOldConvertToNewV1
            frmAA.d_ConvertOK = AddressOf Update4442Ok
            frmAA.ICType = [Enum].Parse(GetType(ICCard_APP.E_ICType), XsUse.Para.ICCardType.Value)
            frmAA.sPassword = XsUse.Para.ICCardPassword.Value
            frmAA.nPort = Val(Replace(UCase(XsUse.Para.ICCardPort.Value), "COM", ""))
            frmAA.CompanyID = XsUse.Para.ICCardQyId.Value
            RaiseEvent ShowVipForm("升级IC卡", "正在启动升级程序", "", True)
            frmAA.ShowDialog()
        Catch ex As Exception
            UseTools.ShowErr(ex, "")

        Finally
            RaiseEvent ShowVipForm("升级IC卡", "正在启动升级程序", "", True)
        End Try

    End Sub
#End Region

End Class
