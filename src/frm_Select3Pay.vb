''' <summary>
''' Every way out of the dialog sets sPayType and then calls Close, so the caller reads sPayType
''' once the dialog has closed to learn what the cashier chose.
''' </summary>
Public Class frm_Select3Pay
    ''' <summary>
    ''' Holds the amount due; it is only displayed through the Je setter, which also refreshes
    ''' lab_Je.
    ''' </summary>
    Private _Je As Decimal = 0
    ''' <summary>
    ''' An empty string means the cashier cancelled. Any other value is one of the codes assigned
    ''' below (ALIPAY, WXPAY, QQPAY, YLPAY, JDPAY, CMBPAY, EPAY, BAIDUPAY, WANJIKA).
    ''' </summary>
    Public sPayType As String = ""
    Public Property Je() As Decimal
        Get
            Return _Je
        End Get
        Set(ByVal value As Decimal)
            _Je = value
            ' The format string keeps at least one integer digit and always two decimals, so 12.5
            ' shows as "￥ 12.50" and 0.5 as "￥ 0.50".
            lab_Je.Text = "￥ " & Format(_Je, "######0.00")
            ' The value -999999 swaps the amount for a prompt asking the user to pick a query
            ' method, so the same dialog can be shown without a price.
            If _Je = -999999 Then
                lab_Je.Text = "选择一个查询的方式"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Top-row and numpad digits map the same way, matching the "按[n]" labels on screen. A key
    ''' event carries one KeyCode, so at most one branch runs. Keys with no mapping leave the dialog
    ''' open.
    ''' </summary>
    Private Sub me_KeyDonw(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.D0 Or e.KeyCode = Keys.NumPad0 Or e.KeyCode = Keys.Escape Then
            sPayType = ""
            Me.Close()
        End If
        If e.KeyCode = Keys.D1 Or e.KeyCode = Keys.NumPad1 Then
            sPayType = "ALIPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D2 Or e.KeyCode = Keys.NumPad2 Then
            sPayType = "WXPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D3 Or e.KeyCode = Keys.NumPad3 Then
            sPayType = "QQPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D4 Or e.KeyCode = Keys.NumPad4 Then
            sPayType = "YLPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D5 Or e.KeyCode = Keys.NumPad5 Then
            sPayType = "JDPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D6 Or e.KeyCode = Keys.NumPad6 Then
            sPayType = "CMBPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D7 Or e.KeyCode = Keys.NumPad7 Then
            sPayType = "EPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D8 Or e.KeyCode = Keys.NumPad8 Then
            sPayType = "BAIDUPAY"
            Me.Close()
        End If
        If e.KeyCode = Keys.D9 Or e.KeyCode = Keys.NumPad9 Then
            sPayType = "WANJIKA"
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' The form has no border or title bar, so a mouse-down on the background areas starts a window
    ''' drag through the helper. The option labels are not in this list, so clicking them selects a
    ''' method instead of dragging.
    ''' </summary>
    Private Sub frm_Get_Dynamic_Id_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown, p_All.MouseDown, p_Bottom.MouseDown, p_Top.MouseDown, lab_Je.MouseDown, lab_Show.MouseDown, pic_Barcode1.MouseDown
        IxdeTroTools.DropForm_No_Title(Me.Handle)
    End Sub

    ''' <summary>
    ''' Each method has a number label and a name label sharing one handler. The code set here must
    ''' match the one KeyDown assigns for the same digit.
    ''' </summary>
    Private Sub butt_AliPay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_AliPay.Click, butt_alipay_ms.Click
        sPayType = "ALIPAY"
        Me.Close()
    End Sub

    Private Sub butt_WeiXinPay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_WeiXinPay.Click, butt_WeiXinPay_ms.Click
        sPayType = "WXPAY"
        Me.Close()
    End Sub

    Private Sub butt_Quit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_Quit.Click, butt_Quit_ms.Click
        sPayType = ""
        Me.Close()
    End Sub

    Private Sub butt_wanjika_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_wanjika.Click, butt_wanjika_ms.Click
        sPayType = "WANJIKA"
        Me.Close()
    End Sub

    Private Sub butt_QQpayMs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_QQpay.Click, butt_QQpayMs.Click
        sPayType = "QQPAY"
        Me.Close()
    End Sub
    Private Sub butt_epay_ms_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_epay.Click, butt_epay_ms.Click
        sPayType = "EPAY"
        Me.Close()
    End Sub
    Private Sub butt_baiduPay_ms_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_baidupay.Click, butt_baiduPay_ms.Click
        sPayType = "BAIDUPAY"
        Me.Close()
    End Sub

    Private Sub butt_ghpay_ms_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_YLPay.Click, butt_YLpay_ms.Click
        sPayType = "YLPAY"
        Me.Close()
    End Sub
    Private Sub butt_jdpay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butt_jdpay.Click, butt_JDPAY_ms.Click
        sPayType = "JDPAY"
        Me.Close()
    End Sub
    Private Sub lab_cmb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lab_Cmb.Click, lab_cmb_num.Click
        sPayType = "CMBPAY"
        Me.Close()
    End Sub
End Class
