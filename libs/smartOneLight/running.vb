Namespace smartOneLight

    ''' <summary>A small borderless "please wait" window over the till; its Text is the message shown.</summary>
    Public Class running
        Inherits Form

        Private ReadOnly lblText As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.CenterScreen
            ShowInTaskbar = False
            TopMost = True
            ClientSize = New Size(320, 80)
            BackColor = Color.White
            Controls.Add(lblText)
            Text = "请稍候..."
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            If lblText IsNot Nothing Then lblText.Text = Text
        End Sub
    End Class

    Public NotInheritable Class GetMsg

        ''' <summary>Asks sText in a Yes/No box titled sTitle and returns "Y" or "N"; sDefault "NO"
        ''' makes No the default button.</summary>
        Public Shared Function YesNo(ByVal sText As String, ByVal sDefault As String, ByVal sTitle As String) As String
            Dim nDefault As MessageBoxDefaultButton = If(UCase(sDefault) = "NO" OrElse UCase(sDefault) = "N", MessageBoxDefaultButton.Button2, MessageBoxDefaultButton.Button1)
            Return If(MessageBox.Show(sText, sTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question, nDefault) = DialogResult.Yes, "Y", "N")
        End Function
    End Class

    Public NotInheritable Class smartlog

        ''' <summary>Writes the exception, after sText, to the log LogPath\Error\yyyyMMdd\sBz.Log
        ''' (Tools.Write_Log with nMaxSize).</summary>
        Public Shared Sub Write_log_Err(ByVal ex As Exception, ByVal sBz As String, ByVal sText As String, ByVal nMaxSize As Integer)
            Tools.Write_Log(get_Error_message(ex, sText), sBz, nMaxSize, "Error")
        End Sub
    End Class
End Namespace
