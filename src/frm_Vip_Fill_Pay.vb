Imports Seapos_WEB_Api_Class
Imports ProcInfoClass
Public Class frm_Vip_Fill_Pay
    ''' <summary>
    ''' Holds the chosen method for the caller to read after the dialog closes: empty on cancel,
    ''' otherwise the fixed code set by the matching handler.
    ''' </summary>
    Public pay_mode As String = ""

    ''' <summary>
    ''' Shared by the close picture and the quit label; cancel reports DialogResult.No, not Cancel,
    ''' so callers should test for OK.
    ''' </summary>
    Private Sub butt_close_Click(sender As System.Object, e As System.EventArgs) Handles butt_close.Click, lab_quit.Click
        pay_mode = ""
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.Close()
        Exit Sub
    End Sub

    Private Sub butt_3Pay_Click(sender As System.Object, e As System.EventArgs) Handles butt_3Pay.Click
        pay_mode = "3PAY"
        ' Setting DialogResult before Close makes ShowDialog return OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
    End Sub

    Private Sub butt_cash_Click(sender As System.Object, e As System.EventArgs) Handles butt_cash.Click
        pay_mode = "现金支付"
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
    End Sub

    Private Sub butt_xyk_Click(sender As System.Object, e As System.EventArgs) Handles butt_xyk.Click
        pay_mode = "信用卡支付"
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
    End Sub

    ''' <summary>
    ''' KeyPreview is on, so digits reach the form even when a button has focus; Handled stops the
    ''' digit going further.
    ''' </summary>
    Private Sub frm_Vip_Fill_Pay_KeyPress(sender As Object, e As Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Select Case e.KeyChar
            Case "1"
                e.Handled = True
                ' The click handlers ignore sender and e, so passing Nothing is enough.
                butt_3Pay_Click(Nothing, Nothing)

            Case "2"
                e.Handled = True
                butt_cash_Click(Nothing, Nothing)

            Case "3"
                e.Handled = True
                butt_xyk_Click(Nothing, Nothing)
            Case "4"
                e.Handled = True
                butt_offline_WriteOff_Click(Nothing, Nothing)

            Case "0"
                e.Handled = True
                butt_close_Click(Nothing, Nothing)
            ' Any other key is left unhandled and passes on as usual.
            Case Else

        End Select
    End Sub


    Private Sub butt_offline_WriteOff_Click(sender As Object, e As EventArgs) Handles butt_offline_WriteOff.Click
        pay_mode = "线下核销码充值"
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
    End Sub
End Class
