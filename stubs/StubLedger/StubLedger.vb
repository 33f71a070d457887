' Not an outside SDK: the order ledger file and the input dialog shared by the payment stand-ins YLPay, YL_Face_Pay, CMB_Pay, China_UMS, MiYa_Pay, TonLinkPay, WFT_Class and WanJiKA_Class.
Imports System.IO
Imports System.Configuration

Namespace StubLedger

    ''' <summary>One order of a stand-in gateway or terminal; amounts in cents.</summary>
    Friend Class LedgerOrder
        Public Id As String = ""        'the gateway's own order number
        Public OutNo As String = ""     'the merchant's order number, voucher number
        Public Code As String = ""      'the pay code, card or face read
        Public Amt As Long = 0
        Public Refunded As Long = 0
        Public State As String = "PAID" 'PAID or CANCEL
        Public Time As String = ""      'yyyyMMddHHmmss
    End Class

    ''' <summary>
    ''' The orders of one stand-in, kept as tab-separated lines in &lt;folder&gt;\&lt;name&gt;.txt. The
    ''' folder is the appSettings key PayLedgerDir of the program's .config file, by default the
    ''' folder PayLedger under the program's base directory.
    ''' </summary>
    Friend Class Ledger
        Private ReadOnly sFile As String
        Public ReadOnly Orders As New List(Of LedgerOrder)

        Public Sub New(ByVal sName As String)
            sFile = Path.Combine(Folder, sName & ".txt")
            If Not File.Exists(sFile) Then Return
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim a() As String = sLine.Split(ControlChars.Tab)
                If a.Length < 7 Then Continue For
                Orders.Add(New LedgerOrder With {.Id = a(0), .OutNo = a(1), .Code = a(2), .Amt = CLng(a(3)),
                                                 .Refunded = CLng(a(4)), .State = a(5), .Time = a(6)})
            Next
        End Sub

        Public Shared Function Folder() As String
            Dim sDir As String = ConfigurationManager.AppSettings("PayLedgerDir")
            If String.IsNullOrEmpty(sDir) Then sDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PayLedger")
            Directory.CreateDirectory(sDir)
            Return sDir
        End Function

        Public Sub Save()
            File.WriteAllLines(sFile, Orders.Select(Function(o) String.Join(ControlChars.Tab, {o.Id, o.OutNo, o.Code,
                                       o.Amt.ToString, o.Refunded.ToString, o.State, o.Time})).ToArray)
        End Sub

        ''' <summary>The order whose own or merchant's number is sId, or Nothing.</summary>
        Public Function Find(ByVal sId As String) As LedgerOrder
            sId = If(sId, "").Trim
            If sId = "" Then Return Nothing
            Return Orders.FirstOrDefault(Function(o) o.Id = sId Or o.OutNo = sId)
        End Function

        Public Function CodeUsed(ByVal sCode As String) As Boolean
            Return Orders.Any(Function(o) o.Code = sCode)
        End Function

        ''' <summary>The last order taken, Nothing when there is none.</summary>
        Public Function Last() As LedgerOrder
            Return Orders.LastOrDefault
        End Function

        ''' <summary>Books a paid order; its own number is sPrefix, the time and a running number.</summary>
        Public Function Add(ByVal sPrefix As String, ByVal sOutNo As String, ByVal sCode As String, ByVal nAmt As Long) As LedgerOrder
            Dim o As New LedgerOrder With {.OutNo = sOutNo, .Code = sCode, .Amt = nAmt, .Time = Format(Date.Now, "yyyyMMddHHmmss")}
            o.Id = sPrefix & o.Time & (Orders.Count + 1).ToString("000000")
            If o.OutNo = "" Then o.OutNo = o.Id
            Orders.Add(o)
            Save()
            Return o
        End Function

        ''' <summary>Refunds nAmt cents of o; returns "" or why it is refused.</summary>
        Public Function Refund(ByVal o As LedgerOrder, ByVal nAmt As Long) As String
            If o Is Nothing Then Return "原订单不存在"
            If o.State <> "PAID" Then Return "原订单已撤销"
            If nAmt <= 0 Then Return "退款金额无效"
            If nAmt > o.Amt - o.Refunded Then Return "退款金额超过可退金额(" & Format((o.Amt - o.Refunded) / 100, "0.00") & ")"
            o.Refunded += nAmt
            Save()
            Return ""
        End Function

        ''' <summary>A scanned pay code: 16 to 24 digits.</summary>
        Public Shared Function IsCode(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso s.Length >= 16 AndAlso s.Length <= 24 AndAlso s.All(Function(c) c >= "0"c And c <= "9"c)
        End Function

        ''' <summary>A bank card number read by a terminal: 12 to 19 digits.</summary>
        Public Shared Function IsCard(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso s.Length >= 12 AndAlso s.Length <= 19 AndAlso s.All(Function(c) c >= "0"c And c <= "9"c)
        End Function

        Public Shared Function Mask(ByVal s As String) As String
            If s.Length <= 8 Then Return s
            Return s.Substring(0, 4) & New String("*"c, s.Length - 8) & s.Substring(s.Length - 4)
        End Function

        Public Shared Sub ShowMsg(ByVal sMsg As String, ByVal sTitle As String)
            MessageBox.Show(sMsg, sTitle)
        End Sub
    End Class

    ''' <summary>
    ''' The input dialog of the stand-ins: shows a prompt and the amount, and leaves the typed or
    ''' scanned text in sDynamic_Id ("" when cancelled).
    ''' </summary>
    Public Class InputForm
        Inherits Form
        Private ReadOnly lab As New Label With {.Dock = DockStyle.Top, .Height = 48}
        Private ReadOnly txt As New TextBox With {.Dock = DockStyle.Top}
        Public Je As Decimal
        Public sDynamic_Id As String = ""

        Public Sub New()
            Dim butOk As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Dock = DockStyle.Left}
            Dim butCanc As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
            Dim pan As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
            pan.Controls.AddRange({butOk, butCanc})
            Controls.AddRange({pan, txt, lab})
            AcceptButton = butOk
            CancelButton = butCanc
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(320, 110)
            Prompt = "请扫描或输入:"
        End Sub

        Public Property Prompt As String = ""

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            lab.Text = Prompt & vbCrLf & "金额: " & Format(Je, "0.00")
            MyBase.OnShown(e)
            txt.Focus()
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            sDynamic_Id = If(DialogResult = DialogResult.OK, txt.Text.Trim, "")
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>Shows the dialog and returns what was entered.</summary>
        Public Shared Function Ask(ByVal sTitle As String, ByVal sPrompt As String, ByVal nJe As Decimal) As String
            Using f As New InputForm With {.Text = sTitle, .Prompt = sPrompt, .Je = nJe}
                f.ShowDialog()
                Return f.sDynamic_Id
            End Using
        End Function
    End Class
End Namespace
