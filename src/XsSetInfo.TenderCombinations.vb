Imports System.Xml.Serialization
Imports seaConstInfo
Imports smartOneLight.Tools
Imports smartOneLight.DbTool
Imports smartOneLight.BillFunction

Partial Public Class XsSetInfo
    Implements IDisposable

#Region "第三方支付取消"
    ''' <summary>
    ''' 第三方支付的取消
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Canc_3Pay()
        Dim sCInfo As String = ""
        Dim s3Pay As String = ""


        ' A blank short name stops here before any event is raised, so neither the opening nor the
        ' closing ShowVipForm call happens.
        sCInfo = Me.get3PaySelect(0) '获得当前第三方结账方简称
        If sCInfo.Trim = "" Then
            Me.XsUse.DisplayText = "取消!撤销"
            Exit Sub
        End If

        Try

            RaiseEvent ShowVipForm("撤销第三方支付", "正在撤销[" & sCInfo & "]第三方支付...", "", False)
            ' UCase makes the match case-insensitive. "QQPAY" has an empty branch, so s3Pay stays
            ' empty and nothing is logged or printed.
            Select Case UCase(sCInfo)
                Case "ALIPAY"
                    s3Pay = Me.AliPay_Canc_GM()
                Case "WXPAY"
                    s3Pay = Me.WeiXin_Canc_Gm()
                Case "QQPAY"
                Case Else
                    Me.ShowFormFix("第三方支付", "撤销功能,现在只支持[微信/支付宝]两种形式", "", False)
                    Me.XsUse.DisplayText = "不支持的撤销!"
                    Exit Sub
            End Select

            ' Only results starting with "OK:" are logged and printed. Any other result ends with
            ' just the Finally event.
            If Mid(s3Pay, 1, 3) = "OK:" Then
                ' The log detail joins the short name and the result, for example "WXPAY|OK:...".
                Make_Xs_Canc("撤销第三方支付[" & sCInfo & "]", sCInfo & "|" & s3Pay, 0)

                Dim tmpStr As String = ""
                tmpStr &= "===============================" & vbNewLine
                tmpStr &= "已撤销->" & s3Pay & vbNewLine
                tmpStr &= vbNewLine
                tmpStr &= vbNewLine
                tmpStr &= "系统已记录撤销信息" & vbNewLine
                tmpStr &= DateTime.Now.ToString & vbNewLine
                tmpStr &= "===============================" & vbNewLine
                PrintString(tmpStr)
                AliPayClass.Tools.showMessage("撤销成功!!" & vbNewLine & "撤销操作已保存到日志", 4, "撤销成功", System.Drawing.ContentAlignment.MiddleCenter)
            End If
        Catch ex As Exception
            smartOneLight.Tools.ShowErr(ex, "")
        Finally
            RaiseEvent ShowVipForm("撤销第三方支付", "正在撤销[" & sCInfo & "]第三方支付...", "", True)
        End Try

    End Sub
#End Region


#Region "用户结帐组合限制"
    ''' <summary>
    ''' 判断这个用户是否可以组合结帐
    ''' </summary>
    ''' <param name="sUser"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function User_Can_Jz_Group(ByVal sUser As String) As Boolean
        Dim sKey As String = ""
        Dim str As String() = Nothing
        Dim tmpStr As String = ""

        '1.先获取设置项目_用户名_不能组合的，如果这个值为真表示这个用户不能组合任何方式

        sKey = RIni(XsUse.Para.WcfParaSetupFile, "自定义结账组合限制", sUser & "_不能组合的", "")
        If sKey = "" Then '如果为空,那么你可以组合
            '2.获取设置项目_用户名_可以组合的
            sKey = RIni(XsUse.Para.WcfParaSetupFile, "自定义结账组合限制", sUser & "_可以组合的", "")
            If sKey = "" Then '如果为空表示无限制
                Return True
            Else
                ' A bill with no payment items yet accepts any method under either rule.
                If Me.XsFkItems.Count <= 0 Then Return True
                ' Entries are not trimmed. With "A,B", the new method is allowed if any existing
                ' item's fkid starts with A or B.
                str = sKey.Split(",")
                For Each tmpStr In str
                    If Me.check_Have_JzMode(tmpStr) Then
                        Return True
                    End If
                Next
                ' The whitelist matched nothing, so the cashier is told and the combination is
                ' refused.
                RaiseEvent ShowVipFormFix("支付方式限制", "支付方式不允许与其中现有方式之一一起使用.", "FIX", False)
                Return False
            End If
        End If
        ' Blacklist path: it is refused as soon as any existing item matches a listed prefix.
        If Me.XsFkItems.Count <= 0 Then Return True
        str = sKey.Split(",")
        For Each tmpStr In str
            If Me.check_Have_JzMode(tmpStr) Then
                RaiseEvent ShowVipFormFix("支付方式限制", "支付方式不允许与其中现有方式之一一起使用.", "FIX", False)
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' 判断现有的结帐方式中是否有sJzMode,有返回true
    ''' </summary>
    ''' <param name="sJzMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function check_Have_JzMode(ByVal sJzMode As String) As Boolean
        For Each s As XsfkItemInfo In Me.XsFkItems
            ' This is a case-insensitive prefix test: "WX" matches fkid "wxpay". An empty entry,
            ' as from "A,,B", has length 0, so it matches every item.
            If UCase(Mid(s.Xsfk.fkid.value, 1, Len(sJzMode))) = UCase(sJzMode) Then Return True
        Next
        Return False
    End Function
#End Region
End Class
