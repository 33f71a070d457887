Imports System.Media

Imports Esc_Print.Tools
Imports smartOneLight.Tools
Imports Esc_Print

Imports GetWcfDataSet
Imports DbFactory
Imports seaPosTableInfo
Imports System.Data.SqlClient
Imports IAccSqliteInterFace

Imports WeiXinPayClass.Tools
Imports Alipay_Class_V2.Tools
Imports WanJiKA_Class.Tools

Imports YL_Face_Pay.YL_Tools
Imports ICCard_APP.IC_Tools
Imports China_UMS.Tools
Imports YLPay.Tools

Partial Public Class XsSetInfo



#Region "销售付款结帐..."

    ''' <summary>
    ''' Order matters: validate, IC card, change allocation, vouchers, member balance, cash
    ''' drawer, local write, then print. Each charge step comes before the local write, so a
    ''' failed write leaves money already taken, which the failure branch reports.
    ''' </summary>
    Public Sub JzOk()
        Dim status As Boolean = False
        Dim myText As String = "" '判断微信支付中获取的信息
        ' These guards run before the Try, so they exit without opening or closing the
        ' progress form.
        If XsItems.Count <= 0 Then
            XsUse.Text = ""
            XsUse.DisplayText = "没有销售商品不允许结账"
            RaiseEvent ShowVipFormFix("结账", "[没有销售商品]不允许结账", "FIX", False)
            Exit Sub
        End If

        If XsFkItems.Count <= 0 Then
            XsUse.Text = ""
            XsUse.DisplayText = "没有付款方式不允许结账"
            RaiseEvent ShowVipFormFix("结账", "没有[付款方式]不允许结账", "FIX", False)
            Exit Sub
        End If
        ' JsXsHj recalculates the totals first, so Hjje reflects the current items and
        ' payments.
        JsXsHj()
        ' Example: with Hjje(SK)=95 and Hjje(XS)=100 the checkout stops; equal amounts pass.
        If Hjje(XsSetInfo.HjMode.SK) < Hjje(XsSetInfo.HjMode.XS) Then
            XsUse.Text = ""
            XsUse.DisplayText = "付款金额不足！"
            Exit Sub
        End If

        Try

            XsUse.InitVIpJe()

            RaiseEvent ShowVipForm("结账", "正在进行结账...", "", False)
            WriteString("xssetJzok:出现正在结账的窗口...")
            Dim jj As Boolean = False
            ' _IC_JZ_OK stays set after a successful card charge, so a retry after a failed
            ' local write does not charge the card again. In that case it only shows the
            ' warning and checkout continues.
            If Not Xs_IC_Card Is Nothing Then

                WriteString("xssetJzok:IC...")

                XsUse.isVip = True
                If Not XsUse._IC_JZ_OK Then
                    jj = IC_Card_JZ_OK()
                    If jj = False Then
                        RaiseEvent ShowVipFormFix("IC", "IC卡【现金支付】出现问题!!", "", False)
                        Exit Sub
                    End If
                    XsUse._IC_JZ_OK = True
                Else
                    RaiseEvent ShowVipFormFix("IC", "IC卡结账正处于金额保护状态,此问题由于本地结账没有成功造成.请联系公司!!" & vbCrLf & "【IC卡金额已经减去】", "", False)
                End If


            End If

            ' jj is reused here to record whether an XJJZ payment line exists. That line
            ' receives the change amount Hjje(ZQ).
            jj = False
            For Each _Fk As XsfkItemInfo In _XsFkItems
                Select Case UCase(_Fk.Xsfk.fkid.value)
                    Case "XJJZ"
                        _Fk.Xsfk.zqje.value = Hjje(XsSetInfo.HjMode.ZQ)
                        jj = True
                End Select
            Next
            ' The voucher step must return text starting with "OK:". Anything else aborts the
            ' checkout, and the Finally block still closes the progress form.
            myText = vouchers_Pay_PL()
            If Mid(myText, 1, 3) <> "OK:" Then
                ShowFormFix("【红包】支付错误!", myText, "Fix", False)
                Exit Sub
            End If

            ' If there is no XJJZ line, the change is put on the first payment line.
            If jj = False Then
                If _XsFkItems.Count >= 1 Then
                    _XsFkItems(0).Xsfk.zqje.value = Hjje(XsSetInfo.HjMode.ZQ)
                End If
            End If

            XjOk = False

            ' This works like the IC step: _Vip_Jz_Ok blocks a second server deduction, and
            ' when it is already set the code warns and carries on.
            If checkHaveVip() Then
                XsUse.isVip = True
                If XsUse._Vip_Jz_Ok = False Then
                    status = VipJzSub()
                    If status = False Then
                        RaiseEvent ShowVipFormFix("VIP", "【会员卡储值支付】出现问题!!", "", False)
                        Exit Sub
                    End If
                    XsUse._Vip_Jz_Ok = True
                Else
                    RaiseEvent ShowVipFormFix("VIP", "会员结账正处于金额保护状态,此问题由于本地结账没有成功造成.请联系公司!!" & vbCrLf & "【服务器金额已经减去】", "", False)
                End If

            End If


            P_NowJzMode = ""
            ' The drawer opens before the sale is written, except in the Self_Sale version.
            If meVer <> AppVer.Self_Sale Then
                OpenBox(False)
            End If

            WriteString("xssetJzok:弹开钱箱...")

            Dim bjz As Boolean = False
            Try
                ' The write is forced to the local database. Any exception becomes bjz=False
                ' and takes the failure branch instead of the outer Catch.
                AccXs.SetMode(E_SetMode.LocalMode)
                bjz = WriteXs()

                WriteString("xssetJzok:记录销售数据...")
            Catch ex As Exception
                WriteError(ex, "WriteXs_Error")
                bjz = False
                ShowErr(ex, "")
            End Try

            ' On success the receipt prints before XsUse.SetJzOk and EJzOk. A print exception
            ' goes to the outer Catch, so SetJzOk and EJzOk are skipped.
            If bjz = True Then
                PrintData()
                WriteString("xssetJzok:打印结束...")

                XsUse.SetJzOk()
                WriteString("xssetJzok:setJzok...")

                RaiseEvent EJzOk("")
                WriteString("xssetJzok:Ejzok Over...")
                Say("结账成功!如需小票点击打印,谢谢光临", 1)
            Else
                If Not Xs_IC_Card Is Nothing Then
                    ' This message is shown only when the card transaction completed. It lists
                    ' whether points were added and cash was deducted, so staff know what the
                    ' card already holds.
                    If Xs_IC_Card.is_XF_OK Then
                        Dim mx As String = "" '这里也提示增加积分的详细到POS 20190506
                        If Xs_IC_Card.VipHy.Hy_info_ifJf Then
                            mx += "IC卡内"
                            mx += vbCrLf + "       【积分已加】"
                        End If

                        If Xs_IC_Card.VipGm.vipIf_Cash Then
                            mx += vbCrLf + "       【金额已经扣除】"
                        End If
                        RaiseEvent ShowVipFormFix("IC卡结账错误", mx + vbCrLf + "   请查询", "", False)
                    End If

                End If
                RaiseEvent ShowVipFormFix("结账发生错误", "系统发生意外数据错误可能是停电,硬盘空间等问题" + vbCrLf + "系统将打印备份数据，请保留并报修", "", False)

                ' The backup header is printed before and after PrintData, so the receipt is
                ' framed by two marked headers.
                Dim sBf As String = ""
                sBf += "备份使用不作为结账凭证!!" + vbCrLf
                sBf += "因为【系统结账错误】才打印此票!!" + vbCrLf
                sBf += DateTime.Now.ToString + vbCrLf
                sBf += "===============================" + vbCrLf
                PrintString(sBf)
                ' If PrintData throws here, the outer Catch takes over, and the second header,
                ' JzError and the voice prompts do not run.
                PrintData() '有必要 解发打印

                sBf = "备份使用不作为结账凭证!!" + vbCrLf
                sBf += "因为【系统结账错误】才打印此票!!" + vbCrLf
                sBf += DateTime.Now.ToString + vbCrLf
                sBf += "===============================" + vbCrLf
                PrintString(sBf)

                ' JzError receives XsUse.Guidstring so the handler can identify the sale that
                ' failed.
                If _HaveVipJz Then
                    RaiseEvent JzError(True, XsUse.Guidstring)
                Else
                    RaiseEvent JzError(False, XsUse.Guidstring)
                End If

                Say("结账失败!请服务人员处理", 1)
                Say("结账失败!请服务人员处理", 1)
            End If
        Catch ex As Exception
            WriteError(ex, "JxOk_最后 Catch Exception")
            ShowErr(ex, "")
        Finally
            WriteString("关闭 VipForm 之前...")
            RaiseEvent ShowVipForm("结账", "正在进行结账...", "", True)
            WriteString("关闭 VipForm 之后...")
        End Try

    End Sub


    '========================================================




    '执行打印的函数
    Public Sub PrintString(ByVal sString As String)
        ' The global isForce_Print value is saved and restored in Finally, so forcing only
        ' lasts for this call, even when it throws.
        Dim _ifprint As Boolean = Esc_Print.Tools.isForce_Print
        Try
            Esc_Print.Tools.isForce_Print = True
            ' Nothing is printed unless the Print parameter is true. The string is still
            ' accepted and no error is raised.
            If XsUse.isTrue(XsUse.Para.Print.Value) Then
                EscPrint.InitPrint()
                EscPrint.PrintData.printString(sString)
            End If
        Catch ex As Exception
            WriteError(ex, "")
            ShowErr(ex, "打印内容出错!!")
            ' Errors are logged and shown, then rethrown as ApplicationException with the
            ' original as inner exception.
            Throw New ApplicationException(ex.Message, ex)
        Finally
            Esc_Print.Tools.isForce_Print = _ifprint
        End Try
    End Sub
    '执行打印的函数
    Public Sub PrintData()

        ' The customer display is updated before the receipt. A display error throws before
        ' any receipt is printed.
        Try
            If XsUse.isTrue(XsUse.Para.Ifshow.Value) Then
                EscDisPlay.PrintData.PrintData(_RowAttach.JZ)
            End If
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox("顾客显示牌错误!!" + vbCrLf + ex.Message)
            Throw New ApplicationException(ex.Message, ex)
        End Try

        Try
            If XsUse.isTrue(XsUse.Para.Print.Value) Then
                EscPrint.InitPrint()
                EscPrint.PrintData.PrintDataV2()
            End If

            '#7 200819 智屏云 语音小票
            PrintAid(XsUse)
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox("打印小票错误!!" + vbCrLf + ex.Message)
            Throw New ApplicationException(ex.Message, ex)
        End Try
    End Sub

    '设置 系统发送空的包头
    Public Function SetAllowUnsafeHeaderParsing20(ByVal useUnsafe As Boolean) As Boolean
        'Get the assembly that contains the internal class   

        Dim aNetAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(System.Net.Configuration.SettingsSection))
        ' This returns True only if every reflective lookup succeeds and the field is set. Any
        ' missing type, instance or field gives False, with no exception. The setting lives on
        ' a static instance, so it affects the whole process.
        If Not aNetAssembly Is Nothing Then
            'Use the assembly in order to get the internal type for the internal class   
            Dim aSettingsType As Type = aNetAssembly.GetType("System.Net.Configuration.SettingsSectionInternal")
            If Not aSettingsType Is Nothing Then
                'Use the internal static property to get an instance of the internal settings class.   
                'If the static instance isn't created allready the property will create it for us.   
                Dim anInstance As Object = aSettingsType.InvokeMember("Section", Reflection.BindingFlags.Static Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.NonPublic, Nothing, Nothing, New Object() {})
                If Not anInstance Is Nothing Then
                    'Locate the private bool field that tells the framework if unsafe header parsing is allowed   
                    Dim aUseUnsafeHeaderParsing As System.Reflection.FieldInfo = aSettingsType.GetField("useUnsafeHeaderParsing", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    If Not aUseUnsafeHeaderParsing Is Nothing Then
                        aUseUnsafeHeaderParsing.SetValue(anInstance, useUnsafe)
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Private Function Check_Local_OD_Have(ByVal sOd As String) As String
        Dim sSql As String = ""
        Dim D As DataTable = Nothing
        Try
            Acc.SetMode(E_SetMode.LocalMode)
            ' Single quotes in Ny and the OD code are doubled before substitution. "limit 0,1"
            ' stops at the first matching row, since only existence matters.
            sSql = "select 'Y' from xsfk where ny='{ny}' and out_trade_no='{od}' limit 0,1;"
            sSql = Replace(sSql, "{ny}", Replace(XsUse.Ny, "'", "''"))
            sSql = Replace(sSql, "{od}", Replace(sOd, "'", "''"))
            sSql = String.Format(sSql, XsUse.Para.SpTableName)
            D = Acc.GetDataTable(sSql, "Table")
            ' Returns "Have" when a payment with this OD code exists for the current Ny,
            ' otherwise "No_Have".
            If D.Rows.Count > 0 Then
                Return "Have"
            Else
                Return "No_Have"
            End If
        Catch ex As Exception
            WriteError(ex, "")
            RaiseEvent ShowVipFormFix("本地查询OD码失败", ex.Message, "FIX", False)
            ' On failure "ERR" is returned in place of "Have"/"No_Have".
            Return "ERR"
        Finally
            ' The table is disposed on every path, including the return inside Try.
            If D Is Nothing Then
            Else
                D.Dispose()
            End If
        End Try
    End Function

    Private Function check_Server_Cods_Od_Have(ByVal sOd As String) As String
        Dim b() As Byte
        Dim xRc As smartOneLight.r_class
        ' The WCF client is built from the setup file named in the parameters.
        Dim _Ac As New AccWcfData(XsUse.Para.WcfSetupFile)
        Dim sPy As String = ""
        XsUse.DisplayText = "正在进行【查询公司支付状态】..."
        Try
            ' Example: with Ny "A1" and OD "123" the string is xsny=A1,fkid='',od=123.
            sPy = "xsny=" + XsUse.Ny + ",fkid=''" + ",od=" + sOd
            RaiseEvent ShowVipForm("【查询公司支付状态】", "正在查询公司支付状态...", "", False)
            b = _Ac.GetSeekZVip("3PAY.SEEK_OD_HAVE", XsUse.Sc, XsUse.Jqh, XsUse.Sky, "查询公司支付状态", sPy)
            RaiseEvent ShowVipForm("【查询公司支付状态】", "查询公司支付状态...", "", True)
            ' A null reply means the request failed, so the fixed "ERR" is returned and the
            ' caller reports it.
            If b Is Nothing Then
                RaiseEvent ShowVipFormFix("【查询公司支付状态】", "请求【公司支付状态】出现网络问题,请稍后再试.", "", False)
                Return "ERR"
            End If
            ' The reply is deserialized without decompression into an r_class. r_code must be
            ' "OK" before r_v is used.
            xRc = CType(ZipDbClass.DSClass.BytesToObject_NoZip(b), smartOneLight.r_class)
            If xRc Is Nothing Then
                RaiseEvent ShowVipFormFix("【查询公司支付状态】", "服务器返回【R_Class】is Nothing" + vbCrLf + "可能因网络故障,堵塞,或服务器问题造成." + vbCrLf + "请稍后再试!", "", False)
                Return "ERR"
            End If
            If xRc.r_code <> "OK" Then
                RaiseEvent ShowVipFormFix("【查询公司支付状态】", xRc.r_msg, "", False)
                Return xRc.r_msg
            End If
            ' r_v is returned as-is; the caller compares it with "Have" without regard to
            ' case.
            Return xRc.r_v
        Catch ex As Exception
            WriteError(ex, "")
            ShowErr(ex, "")
            Return ex.Message
        Finally
            b = Nothing
            xRc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The local table is checked first and the server only if the local answer is neither
    ''' "Have" nor "ERR". Anything else from the server, such as a message or another r_v, is
    ''' passed back unchanged.
    ''' </summary>
    Public Function check_Local_Cods_Have(ByVal sOd) As String
        Dim s As String = ""
        '第二步 先检查本地数据库是否包含
        s = Check_Local_OD_Have(sOd)
        ' Comparison ignores case, so "have", "HAVE" and "Have" all match.
        If s.ToUpper = "have".ToUpper Then
            RaiseEvent ShowVipFormFix("支付查询", "输入的OD码,在[本地数据库]已经被使用!", "FIX", False)
            Return "Have"
        End If

        If s.ToUpper = "ERR" Then
            RaiseEvent ShowVipFormFix("支付查询失败", "[本地数据库]发生错误!", "FIX", False)
            Return "ERR"
        End If
        '第二部 检查公司是否包含
        s = check_Server_Cods_Od_Have(sOd)
        If s.ToUpper = "have".ToUpper Then
            RaiseEvent ShowVipFormFix("支付查询", "输入的OD码,在[公司服务器]已经被使用!", "FIX", False)
            Return "Have"
        End If

        If s.ToUpper = "ERR" Then
            RaiseEvent ShowVipFormFix("支付查询失败", "[公司服务器]查询发生错误!", "FIX", False)
            Return "ERR"
        End If

        Return s
    End Function

#End Region

End Class
