Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>Drives a dialog as the cashier does: shown modally, one key once it is up.</summary>
Friend Module DialogDriver
    ''' <summary>
    ''' Sends oKey (KeyPress or KeyDown) to oTarget, or to the form, and returns what ShowDialog gives.
    ''' bStayed tells whether the key left the dialog open; it is then closed here.
    ''' </summary>
    Function Press(f As Form, oKey As EventArgs, ByRef bStayed As Boolean, Optional oTarget As Control = Nothing) As DialogResult
        Dim bClosing As Boolean = False, bOpen As Boolean = False
        AddHandler f.FormClosing, Sub() bClosing = True
        AddHandler f.Shown, Sub()
                                Dim sOn As String = If(TypeOf oKey Is KeyPressEventArgs, "OnKeyPress", "OnKeyDown")
                                GetType(Control).GetMethod(sOn, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(If(oTarget, f), {oKey})
                                bOpen = Not bClosing AndAlso f.DialogResult = DialogResult.None
                                If bOpen Then f.Close()
                            End Sub
        Dim r As DialogResult = f.ShowDialog()
        bStayed = bOpen
        Return r
    End Function
End Module

Public Class DialogTests

    <Fact>
    Public Sub VipFillPay_DigitChoosesPayment_ZeroCloses_OtherKeysPass()
        Dim bStayed As Boolean
        Dim f As New frm_Vip_Fill_Pay
        Assert.Equal(DialogResult.OK, Press(f, New KeyPressEventArgs("2"c), bStayed))
        Assert.Equal("现金支付", f.pay_mode)
        f = New frm_Vip_Fill_Pay With {.pay_mode = "3PAY"}
        Assert.Equal(DialogResult.No, Press(f, New KeyPressEventArgs("0"c), bStayed))
        Assert.Equal("", f.pay_mode)
        Dim k As New KeyPressEventArgs("9"c)
        Press(New frm_Vip_Fill_Pay, k, bStayed)
        Assert.True(bStayed)
        Assert.False(k.Handled)
    End Sub

    <Fact>
    Public Sub Frmtest_ShowDatatableTakesTheNewTablesColumns()
        Dim f As New frmtest
        f.Show()
        Dim t1 As New DataTable, t2 As New DataTable
        t1.Columns.Add("a") : t1.Columns.Add("b") : t2.Columns.Add("c")
        t2.Rows.Add("x")
        f.ShowDatatable(t1)
        f.ShowDatatable(t2)
        Assert.Equal({"c"}, f.dg.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.Name).ToArray())
        Assert.Equal(1, f.dg.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
        f.Button1.PerformClick()
        Assert.False(f.Visible)
    End Sub
End Class
