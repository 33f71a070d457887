Public Class frm_Get_Kargo_Id
    ''' <summary>
    ''' Compared with each key's KeyCode in the text box; the default -1 matches no key, so only Esc
    ''' or Cancel cancel until a caller sets it.
    ''' </summary>
    Public CancKeyNum As Integer = -1
    ''' <summary>
    ''' Result read by the caller: the typed text after OK, or empty after any cancel path.
    ''' </summary>
    Public sDynamic_Id As String = ""

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        sDynamic_Id = text_DId.Text
        Me.Close()
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        sDynamic_Id = ""
        Me.Close()
    End Sub
    Private Sub text_DId_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles text_DId.KeyDown
        If e.KeyCode = Me.CancKeyNum Then
            ' Routed through the Cancel handler so the result is cleared and DialogResult becomes
            ' Cancel.
            Cancel_Button_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub frm_Get_Dynamic_Id_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown, lab_Show.MouseDown, lab_Xx.MouseDown, p_All.MouseDown, p_Bottom.MouseDown, p_Top.MouseDown, T_Panel.MouseDown, pic_barcode2.MouseDown
        ' Every surface except the text box and buttons shares this handler and passes this form's
        ' handle.
        DropForm_No_Title(Me.Handle)
    End Sub
End Class
