Option Explicit On
Public Class frmtest

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
    Public Sub ShowDatatable(ByVal dTab As DataTable)
        ' Setting DataSource to Nothing first drops the old binding, so the grid rebuilds its
        ' columns from dTab.
        dg.DataSource = Nothing
        dg.DataSource = dTab
    End Sub
End Class
