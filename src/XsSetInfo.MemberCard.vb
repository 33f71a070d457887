Imports WeiXinPayClass
Imports ParaInfoClass
Imports ProcInfoClass
Imports GetWcfDataSet
Imports smartOneLight
Imports System.Xml.Serialization

Partial Public Class XsSetInfo

#Region "会员刷卡"

    ''' <summary>
    ''' 整理验证时的错误问题
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function isError(ByVal bytes() As Byte) As Boolean
        Dim sReturn As Boolean

        ' Only replies of at most two bytes can be status codes, so any longer reply is treated as
        ' data and never as an error.
        If bytes.Count > 2 Then
            Return False
        End If

        ' The reply is decoded with the system default code page and upper-cased, so "no" matches
        ' "NO". A code that matches no case leaves sReturn at its default of False, and so does an
        ' empty array.
        Select Case UCase(System.Text.Encoding.Default.GetString(bytes))  '这里的is后跟的是返回值
            Case "MC" '服务器无法被连接
                RaiseEvent ShowVipFormFix("兑换", "创建类:GetdataPrarInfo出错!!", "", True)
                sReturn = True
            Case "NO" '没有找到这个会员的信息 
                RaiseEvent ShowVipFormFix("兑换", "没有找到这个会员的信息!!", "", True)
                sReturn = True
            Case "-0" '此会员的积分负数
                RaiseEvent ShowVipFormFix("兑换", "此会员的积分是负数!!", "", True)
                sReturn = True
            ' A single-character reply "0" is its own case, separate from the two-character "-0"
            ' above.
            Case "0" '此会员的积分是0 
                RaiseEvent ShowVipFormFix("兑换", "此会员的积分是0!!", "", True)
                sReturn = True
            Case "ND"  '没有可供兑换的项目
                RaiseEvent ShowVipFormFix("兑换", "没有找到可供兑换的项目", "", True)
                sReturn = True
            Case "ER"  '行程间发送错误!
                RaiseEvent ShowVipFormFix("兑换", "错误!进行会员积分兑换时服务器错误!", "", True)
                sReturn = True
            Case "EV"  '程序开始运行产生的错误
                RaiseEvent ShowVipFormFix("兑换", "积分兑换GetdataParaInfo错误!!", "", True)
                sReturn = True
            Case "EA"  '积分兑换AccwcfData异常
                RaiseEvent ShowVipFormFix("兑换", "AccwcfData积分兑换错误!!", "", True)
                sReturn = True
            Case "HN" '不能连接服务器
                RaiseEvent ShowVipFormFix("兑换", "不能连接服务器!!", "", True)
                sReturn = True
            Case Else
        End Select
        Return sReturn
    End Function

    Private Sub Jfdh(ByVal sVipId() As String)
        ' The first character of the card number gives its type. UCase makes a lower-case q or o
        ' count as a temporary voucher too.
        Dim ss As String = Mid(sVipId(2), 1, 1)
        Dim aOk As Boolean = False
        ss = UCase(ss)
        If ss = "Q" Or ss = "O" Then
            RaiseEvent ShowVipFormFix("兑换", "临时票券！不允许积分兑换!", "", True)
        Else
        End If
    End Sub

    Private Function VipJFDhFromServer(ByVal sVipId() As String) As Boolean
        Dim mydate As AccWcfData = New AccWcfData(XsUse.Para.WcfSetupFile)
        Dim myDs As System.Data.DataSet = Nothing

        Dim bytes() As Byte = Nothing
        XsUse.DisplayText = "正在向服务器发送请求..."
        ' The False flag is raised before the blocking GetSeekZVip call and the True flag after
        ' it, bracketing the wait.
        RaiseEvent ShowVipForm("积分兑换", "正在查找积分兑换资料...(23秒后超时.)", "", False)
        bytes = mydate.GetSeekZVip(sVipId(0), XsUse.Sc, XsUse.Skj, XsUse.Sky, sVipId(1), sVipId(2))
        RaiseEvent ShowVipForm("积分兑换", "正在查找积分兑换资料...", "", True)
        If bytes Is Nothing = True Then
            XsUse.DisplayText = "无法连接服务器.网络错误!"
            Return False
        Else
            ' Replies of two bytes or fewer go to CheckReturnOk as status text. If it accepts
            ' them, they still fall through to GetZipSDataSet below.
            If bytes.Length <= 2 Then
                If Not CheckReturnOk(sVipId(0), System.Text.Encoding.Default.GetString(bytes)) Then
                    Return False
                End If
            End If
            myDs = mydate.GetZipSDataSet(bytes)
            Return True
        End If
    End Function

    ''' <summary>
    ''' 查找客人资料:但不记录在【vip/svip/qvip】
    ''' </summary>
    ''' <param name="sVIp_Id"></param>
    ''' <remarks></remarks>
    Public Sub SeekVip(Optional ByVal sVIp_Id As String = "")
        Dim sVipId(2) As String
        ' With no id passed, GetVipId("SEEK") supplies the whole triple. Otherwise the triple is
        ' built here as mode SEEK, kind VIP and the given number.
        If sVIp_Id.Trim = "" Then
            sVipId = GetVipId("SEEK")
        Else
            sVipId(0) = "SEEK"
            sVipId(1) = "VIP"
            sVipId(2) = sVIp_Id
        End If
        ' An empty kind means no card was obtained, so the lookup is abandoned.
        If sVipId(1) = "" Then
            Exit Sub
        End If
        SeekVipOk(sVipId)
    End Sub

    ''' <summary>
    ''' 查找会员资料：但不记录在【sET.vip/sET.svip/sET.qvip】
    ''' </summary>
    ''' <param name="sVipId"></param>
    ''' <remarks></remarks>
    Private Sub SeekVipOk(ByVal sVipId() As String)
        Dim ss As String = Mid(sVipId(2), 1, 1) '第一个字符:类型
        Dim aOk As Boolean = False
        ss = UCase(ss)
        ' Temporary vouchers cannot be looked up this way, so only member cards reach VipZSeekok.
        If ss = "Q" Or ss = "O" Then
            MsgBox("临时票券！无法查询到信息!!")
        Else
            aOk = VipZSeekok(sVipId)
        End If
    End Sub

    Public Sub active_KarGo()
        Dim sKargoId As String = ""
        Dim sKargoInputForm As New frm_Get_Kargo_Id
        sKargoInputForm.ShowDialog()
        ' An empty sDynamic_Id after the dialog closes means nothing was scanned.
        If sKargoInputForm.sDynamic_Id = "" Then
            XsUse.DisplayText = "没有扫描激活码."
            Exit Sub
        End If
        sKargoId = sKargoInputForm.sDynamic_Id

        ' The activation code must be longer than 15 characters. A 15-character code is rejected,
        ' and a 16-character one goes on to the server.
        If sKargoId.Length <= 15 Then
            WeiXinTools.showMessage("激活码错误,扫描的激活码不正确", WeiXinPayClass.frm_Message.Message_Icon.i_warn, "激活卡", ContentAlignment.MiddleCenter)
            Exit Sub
        End If

        Dim bytes() As Byte = Nothing
        Dim sRq As String = ""
        Dim mydate = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)

        XsUse.DisplayText = "正在激活Kargo请稍后..."
        ' The request is positional and comma-joined: Sc, Skj, Sky, code, Ny, date, time, client
        ' info joined with "|", then Lsh. The server reads the fields by position, so none of the
        ' values may contain a comma.
        sRq = XsUse.Sc & "," & XsUse.Skj & "," & XsUse.Sky & "," & sKargoId & "," & XsUse.Ny _
                    & "," & Format(DateTime.Now, "yyyy-MM-dd") & "," & Format(DateTime.Now, "HH:mm:ss") & "," & NetTools.getClientInfo("", "", "|") & "," & XsUse.Lsh

        Dim sMsg As String
        RaiseEvent ShowVipForm("Kargo", "正在激活Kargo请稍后...(20秒后超时.)", "", False)
        ' "KarGo" in the first argument selects activation. The request string travels in the
        ' second argument, and the remaining ones are left empty.
        bytes = mydate.GetSeekZVip("KarGo", sRq, "", "", "", "")
        RaiseEvent ShowVipForm("Kargo", "正在激活Kargo请稍后....", "", True)

        If bytes Is Nothing = True Then
            XsUse.DisplayText = "激活卡出现问题.无法连接服务器.网络错误!"
            Exit Sub
        End If

        sMsg = System.Text.Encoding.Default.GetString(bytes)
        ' "FF" in any letter case is the server's network-failure reply. It asks the cashier to
        ' repeat the activation instead of showing it as an error.
        If UCase(sMsg) = "FF" Then
            WeiXinTools.showMessage("由于【网络原因】无法激活卡片，请按13+F4重新激活", WeiXinPayClass.frm_Message.Message_Icon.i_warn, "Kargo", ContentAlignment.MiddleCenter)
            Exit Sub
        End If

        ' Any reply that does not begin with "OK:" is shown whole as the error text.
        If Mid$(sMsg, 1, 3) <> "OK:" Then
            ShowFormFix("激活卡错误!", sMsg, "Fix", False)
            Exit Sub
        End If

        ' What remains after removing "OK:" is the receipt template for the activated card.
        Dim sPrint = IxdeTroTools.ReplaceExp(sMsg, "OK:", "")

        ' The template placeholders are filled in order: from XsUse properties, then from
        ' XsUse.Para property values, then from XsUse fields.
        repl_PropertyValue(sPrint, "xsuse", XsUse)
        repl_Para_PropertyValue(sPrint, "para", XsUse.Para)
        repl_FieldValue(sPrint, "xsuse", XsUse)
        If sPrint <> "" Then
            PrintString(sPrint)
        End If
        MsgBox(sPrint)

        WeiXinTools.showMessage("Kargo 激活成功 !", WeiXinPayClass.frm_Message.Message_Icon.i_ok, "激活卡", ContentAlignment.MiddleCenter)
    End Sub
    '修改会员密码
    '会员号:sCardId
    '修改密码:sNewPasswor
    Public Function VipChangePassword(ByVal sCardId As String, ByVal sNewPassword As String) As Boolean
        Dim mydate = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim myDs As System.Data.DataSet = Nothing
        Dim bytes() As Byte = Nothing
        XsUse.DisplayText = "正在查找并更新会员消费密码..."
        RaiseEvent ShowVipForm("会员", "正在查找并更新会员消费密码...(20秒后超时.)", "", False)
        Dim sReturnMsg As String = ""
        Try
            ' The new password is passed in two argument positions. This call identifies the
            ' terminal with Jqh, where the lookup calls use Skj.
            sReturnMsg = mydate.changeVipPassword(XsUse.Sc, XsUse.Jqh, XsUse.Sky, sCardId, sNewPassword, sNewPassword, "", Nothing)
            ' Only the exact reply "OK" counts as success. Any other text is shown to the cashier
            ' after "错误!!".
            If sReturnMsg <> "OK" Then
                ShowFormFix("更改会员消费密码", "错误!!" & sReturnMsg, "", False)
                Return False
            End If
            Return True
        Catch ex As Exception
            ShowFormFix("更改会员消费密码", "更改错误!!" & ex.Message, "", False)
            Return False
        Finally
            ' The Finally block raises ShowVipForm with True on every path, including failures and
            ' exceptions, so the wait message is always cleared.
            RaiseEvent ShowVipForm("会员", "正在查找会员...", "", True)
        End Try
    End Function

    Private Function VipZSeekok(ByVal sVipId() As String) As Boolean
        Dim mydate = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim myDs As System.Data.DataSet = Nothing

        Dim bytes() As Byte = Nothing
        XsUse.DisplayText = "正在查找会员..."
        RaiseEvent ShowVipForm("会员", "正在查找会员...(20秒后超时.)", "", False)
        bytes = mydate.GetSeekZVip(sVipId(0), XsUse.Sc, XsUse.Skj, XsUse.Sky, sVipId(1), sVipId(2))
        RaiseEvent ShowVipForm("会员", "正在查找会员...", "", True)
        If bytes Is Nothing = True Then
            XsUse.DisplayText = "无法连接服务器.网络错误!"
            Return False
        Else
            If bytes.Length <= 2 Then
                If Not CheckReturnOk(sVipId(0), System.Text.Encoding.Default.GetString(bytes)) Then
                    Return False
                End If
            End If
            ' This lookup only builds an XsCardItemInfo and raises ShowSeekVip. It never adds to
            ' _SaleCardItems or sets VipMode, so the sale is left unchanged.
            myDs = mydate.GetZipSDataSet(bytes)
            Dim aInfo As XsCardItemInfo = New XsCardItemInfo
            aInfo.MakeInfoByDataSet(myDs, sVipId)
            RaiseEvent ShowSeekVip("会员", "会员查询", aInfo, Me)
            Return True
        End If
    End Function

    ''' <summary>
    ''' 刷卡
    ''' </summary>
    ''' <param name="sSaleMode"></param>
    ''' <param name="sVIp_Id"></param>
    ''' <remarks></remarks>
    Public Sub ScanVip(ByVal sSaleMode As String, Optional ByVal sVIp_Id As String = "")
        ' The scan-order rule applies only in sale mode. "Before" styles need an empty item list;
        ' "after" styles need at least one item. For example, style "后" with 0 items is refused.
        ' Any other style value allows a scan at any time.
        If XsMode = UiMode.SaleMode Then
            Select Case XsUse.Para.VipScanStyle.Value
                Case "置前", "无商品", "前", "之前"
                    If XsItems.Count > 0 Then
                        XsUse.DisplayText = "【刷卡置前模式】,必须在销售【之前】刷卡!!"
                        Exit Sub
                    End If
                Case "置后", "有商品", "之后", "后"
                    If XsItems.Count <= 0 Then
                        XsUse.DisplayText = "【刷卡置后模式】,必须在销售【之后】刷卡!!"
                        Exit Sub
                    End If
                Case Else

            End Select
        End If
        ' This comparison is case-sensitive, so only an exact "XS" skips the ifCanUseVip check.
        ' Redeem and recharge modes need it to confirm the card may be used.
        If sSaleMode <> "XS" Then   '兑换或充值时。需要查询单头里的会员号
            If Not ifCanUseVip() Then
                Exit Sub
            End If
        End If

        Dim sVipId(2) As String
        If sVIp_Id.Trim = "" Then
            sVipId = GetVipId(sSaleMode)
        Else
            sVipId(0) = sSaleMode
            sVipId(1) = "VIP"
            sVipId(2) = sVIp_Id
        End If
        ' An empty kind from GetVipId means no card was read, so VipOk is never called.
        If sVipId(1) = "" Then
            Exit Sub
        End If

        VipOk(sVipId)
    End Sub

    Private Function VipQok(ByVal sVipId() As String) As Boolean
        Dim mydate = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim myDs As System.Data.DataSet = Nothing

        Dim bytes() As Byte = Nothing
        XsUse.DisplayText = "正在查找票券..."
        ' The leading type letter is dropped before the server call, so "Q12345" is sent as
        ' "12345".
        Dim sQlsh = Mid(sVipId(2), 2, sVipId(2).Length - 1)
        RaiseEvent ShowVipForm("票券", "正在查找票券...(20秒后超时.)", "", False)
        bytes = mydate.GetQVip(sVipId(0), XsUse.Sc, XsUse.Skj, XsUse.Sky, sVipId(1), sQlsh)
        RaiseEvent ShowVipForm("票券", "正在查找票券...", "", True)
        If bytes Is Nothing = True Then
            ' A voucher network failure also opens a fixed message form, unlike the member
            ' lookups, which only set DisplayText.
            ShowFormFix("会员刷卡【失败】", "无法连接服务器.网络错误!" & vbCrLf _
                        & "造失败的原因最大的可能是网络延迟问题!!", "会员刷卡【失败】", False)
            XsUse.DisplayText = "无法连接服务器.网络错误!"
            Return False
        Else
            If bytes.Length <= 2 Then
                If Not CheckReturnOk(sVipId(0), System.Text.Encoding.Default.GetString(bytes)) Then
                    Return False
                End If
            End If
            myDs = mydate.GetZipSDataSet(bytes)
            Dim aInfo As XsCardItemInfo = New XsCardItemInfo
            aInfo.MakeInfoByDataSet(myDs, sVipId)
            ' Modes other than XS and JZ neither store nor apply the voucher, yet the function
            ' still returns True.
            If UCase(sVipId(0)) = "XS" Then  '销售
                _SaleCardItems.Add(aInfo)
                XsUse.VipMode = True
            End If
            If UCase(sVipId(0)) = "JZ" Then   '积值
                JzVipLy(aInfo)
                JzVip(aInfo)
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' 会员刷卡
    ''' </summary>
    ''' <param name="sVipId"></param>
    ''' <remarks></remarks>
    Private Function VipZok(ByVal sVipId() As String) As Boolean
        Dim mydate = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim myDs As System.Data.DataSet = Nothing

        Dim bytes() As Byte = Nothing
        XsUse.DisplayText = "正在查找会员..."
        RaiseEvent ShowVipForm("会员", "正在查找会员...(30秒后超时.)", "", False)
        bytes = mydate.GetZVip(sVipId(0), XsUse.Sc, XsUse.Skj, XsUse.Sky, sVipId(1), sVipId(2))
        RaiseEvent ShowVipForm("会员", "正在查找会员...", "", True)
        If bytes Is Nothing = True Then
            XsUse.DisplayText = "无法连接服务器.网络错误!"
            Return False
        Else
            ' Member replies of up to 500 bytes are first checked by CheckReturnOk. Voucher and
            ' seek lookups use a two-byte limit instead.
            If bytes.Length <= 500 Then
                If Not CheckReturnOk(sVipId(0), System.Text.Encoding.Default.GetString(bytes)) Then
                    Return False
                End If
            End If
            myDs = mydate.GetZipSDataSet(bytes)
            Dim aInfo As XsCardItemInfo = New XsCardItemInfo
            aInfo.MakeInfoByDataSet(myDs, sVipId)
            If UCase(sVipId(0)) = "XS" Then  '销售
                XsUse.DisplayText = "刷卡成功!"
                _SaleCardItems.Add(aInfo)
                XsUse.VipMode = True
            End If
            If UCase(sVipId(0)) = "JZ" Then   '积值
                JzVipLy(aInfo)
                JzVip(aInfo)
            End If
            ' The birthday greeting runs after the card has already been stored or applied. It
            ' never affects the returned result.
            If checkVipSr(aInfo.Card.sr.value) Then
                ShowFormFix("会员生日快乐!!", "【生日快乐】❤" + aInfo.Card.mc.value + "❤" + vbCrLf + getSrDate(aInfo.Card.sr.value), "生日快乐", False)
            End If
            Return True
        End If
    End Function

    Public Function getSrDate(ByVal sVipSrdate As String) As String
        Dim sVipSr As Date = Date.Now
        Dim sVipmmdd As String = ""
        Try
            ' DateTime.Parse uses the current culture, so the stored birthday must be in a format
            ' that culture accepts.
            sVipSr = DateTime.Parse(sVipSrdate)
            ' For example, "1990-03-07" returns "03-07". Text that cannot be parsed returns "".
            sVipmmdd = Format(sVipSr, "MM-dd")
            Return sVipmmdd
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function checkVipSr(ByVal sVipSrDate As String) As Boolean
        ' A blank birthday, or one made only of spaces, returns False without parsing.
        If sVipSrDate.Trim = "" Then Return False
        Dim sVipSr As Date = Date.Now
        Dim sVipmmdd As String = ""
        Dim sTodayDate As String = Format(DateTime.Now, "MMdd")
        Try
            sVipSr = DateTime.Parse(sVipSrDate)
            sVipmmdd = Format(sVipSr, "MMdd")
            ' Only month and day are compared, so the year of birth never matters. A birthday on
            ' 29 February matches only in leap years, and "1985-12-25" matches on every 25
            ' December.
            If sVipmmdd = sTodayDate Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Text that cannot be parsed counts as not a birthday, so no greeting is shown.
            Return False
        End Try
    End Function


#End Region

End Class
