Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>The payment and voucher dialogs' keys (O1, O2, O3, O5), shown under Mono.</summary>
Public Class DialogKeyTests

    <Fact>
    Public Sub Select3Pay_DigitPicksProvider_ZeroOrEscCancels_OtherKeysStay()
        Dim bStayed As Boolean
        ' Setting Je formats the label with the currency sign and two decimals: 12.5 shows as "￥
        ' 12.50".
        Dim f As New frm_Select3Pay With {.Je = 12.5D}
        Assert.Equal("￥ 12.50", f.lab_Je.Text)
        ' The digit 1 picks ALIPAY.
        Press(f, New KeyEventArgs(Keys.NumPad1), bStayed)
        Assert.Equal("ALIPAY", f.sPayType)
        ' A Je of -999999 shows a prompt in place of an amount.
        f = New frm_Select3Pay With {.sPayType = "WXPAY", .Je = -999999}
        Assert.Equal("选择一个查询的方式", f.lab_Je.Text)
        ' Escape closes the dialog and clears the preset sPayType.
        Press(f, New KeyEventArgs(Keys.Escape), bStayed)
        Assert.False(bStayed)
        Assert.Equal("", f.sPayType)
        ' A letter key leaves the dialog open.
        Press(New frm_Select3Pay, New KeyEventArgs(Keys.A), bStayed)
        Assert.True(bStayed)
    End Sub

    <Fact>
    Public Sub Get3PayId_EnterTakesANumericCode_ElseErr_CancelKeyClears()
        Dim bStayed As Boolean
        Dim f As New frm_Get_3Pay_Id With {.Je = 5}
        f.text_DId.Text = "134567"
        ' An all-digit code is taken as it is.
        Assert.Equal(DialogResult.OK, Press(f, New KeyEventArgs(Keys.Enter), bStayed, f.text_DId))
        Assert.Equal("134567", f.sDynamic_Id)
        f = New frm_Get_3Pay_Id
        f.text_DId.Text = "12A"
        ' A code with a letter still closes with OK, but sDynamic_Id carries "ERR:" plus the
        ' input, and the box is emptied.
        Assert.Equal(DialogResult.OK, Press(f, New KeyEventArgs(Keys.Enter), bStayed, f.text_DId))
        Assert.Equal("ERR:扫描的支付码不正确!!!->[12A]", f.sDynamic_Id)
        Assert.Equal("", f.text_DId.Text)
        ' The key set in CancKeyNum cancels the dialog and drops the typed code.
        f = New frm_Get_3Pay_Id With {.CancKeyNum = Keys.F5}
        f.text_DId.Text = "134567"
        Assert.Equal(DialogResult.Cancel, Press(f, New KeyEventArgs(Keys.F5), bStayed, f.text_DId))
        Assert.Equal("", f.sDynamic_Id)
    End Sub

    <Fact>
    Public Sub GetKargoId_OkTakesTheCode_CancelKeyClears()
        Dim bStayed As Boolean
        Dim f As New frm_Get_Kargo_Id With {.CancKeyNum = Keys.F5}
        f.text_DId.Text = "1234567890123456"
        Assert.Equal(DialogResult.Cancel, Press(f, New KeyEventArgs(Keys.F5), bStayed, f.text_DId))
        Assert.Equal("", f.sDynamic_Id)
        f = New frm_Get_Kargo_Id
        ' The form is shown without ShowDialog so that the button click runs on a visible form.
        f.Show()
        f.text_DId.Text = "1234567890123456"
        f.OK_Button.PerformClick()
        Assert.Equal(DialogResult.OK, f.DialogResult)
        Assert.Equal("1234567890123456", f.sDynamic_Id)
    End Sub

    <Fact>
    Public Sub GetVouId_F6SwitchesScanAndCancelMode_CancelKeyClears()
        Dim bStayed As Boolean
        Dim f As New frm_Get_VOU_Id
        f.Scan_mode = frm_Get_VOU_Id.Get_Vou_Mode.Scan
        ' F6 switches Scan to Canc, keeps the dialog open and relabels it.
        Press(f, New KeyEventArgs(Keys.F6), bStayed, f.text_DId)
        Assert.True(bStayed)
        Assert.Equal(frm_Get_VOU_Id.Get_Vou_Mode.Canc, f.Scan_mode)
        Assert.Equal("撤销【活动码占用】", f.lab_Show.Text)
        f = New frm_Get_VOU_Id With {.CancKeyNum = Keys.F2}
        f.Scan_mode = frm_Get_VOU_Id.Get_Vou_Mode.Canc
        f.text_DId.Text = "V1"
        Assert.Equal(DialogResult.Cancel, Press(f, New KeyEventArgs(Keys.F2), bStayed, f.text_DId))
        Assert.Equal("", f.sDynamic_Id)
    End Sub


    <Fact>
    Public Sub GetVouId_SlowTypingIsCleared_UnlessTheScanCheckIsOff()
        ' With vipScanMode "True" the box is emptied after slow typing; with "False" the text
        ' stays.
        For Each sCheck As String In {"True", "False"}
            Dim f As New frm_Get_VOU_Id With {.Para = New ParaInfoClass.ParaInfo}
            f.Para.vipScanMode.Value = sCheck
            f.Show()
            f.text_DId.Text = "V1"
            ' One keypress is sent, then the loop waits up to 800 ms for the form to empty the
            ' box.
            GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.text_DId, {New KeyPressEventArgs("1"c)})
            Dim w As Stopwatch = Stopwatch.StartNew()
            While w.ElapsedMilliseconds < 800 AndAlso f.text_DId.Text <> ""
                ' DoEvents pumps messages so the form's own timer can fire while the test waits.
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.Equal(sCheck = "False", f.text_DId.Text = "V1")
            f.Close()
        Next
    End Sub
End Class
