' Stand-in support shared by the stand-ins for the payment gateway SDKs AliPayClass, Alipay_Class_V2, WeiXinPayClass and QQPayClass: the gateways' order ledger and their plain dialogs.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace PayStandIn

    ''' <summary>One order of a gateway's ledger; amounts in yuan.</summary>
    Public Class PayOrder
        Public Od As String = ""
        Public Td As String = ""
        Public Code As String = ""
        Public Buyer As String = ""
        Public Je As Decimal
        Public Refunded As Decimal
        Public Revoked As Boolean
        Public PayTime As Date
    End Class

    ''' <summary>
    ''' A gateway's orders, kept in the file &lt;sDir&gt;/&lt;gateway&gt;.txt (one tab-separated order a line), so
    ''' that a later run finds them. Each call answers Nothing when done, or the refusal as
    ''' {WeChat/QQ err_code, Alipay error code, message}.
    ''' </summary>
    Public Class PayLedger
        ''' <summary>The ledger folder; by default PayLedger under the application's base folder.</summary>
        Public Shared sDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PayLedger")
        Private Shared ReadOnly oLock As New Object
        Private Shared ReadOnly oRnd As New Random
        Private Shared ReadOnly Errs As New Dictionary(Of String, String()) From {
            {"AUTH_CODE_INVALID", {"AUTH_CODE_INVALID", "PAYMENT_AUTH_CODE_INVALID", "付款码无效,请重新扫码"}},
            {"AUTH_CODE_USED", {"AUTHCODEEXPIRE", "PAYMENT_AUTH_CODE_INVALID", "付款码已使用,请顾客刷新付款码"}},
            {"PARAM_ERROR", {"PARAM_ERROR", "INVALID_PARAMETER", "参数错误:订单号为空或金额不大于0"}},
            {"OUT_TRADE_NO_USED", {"OUT_TRADE_NO_USED", "TRADE_HAS_SUCCESS", "商户订单号重复"}},
            {"ORDER_NOT_EXIST", {"ORDERNOTEXIST", "TRADE_NOT_EXIST", "订单不存在"}},
            {"TRADE_CLOSED", {"TRADE_STATE_ERROR", "TRADE_HAS_CLOSE", "订单已撤销"}},
            {"REFUND_FEE_INVALID", {"INVALID_REQUEST", "REFUND_AMT_NOT_EQUAL_TOTAL", "退款金额无效或超过可退金额"}},
            {"TRADE_HAS_REFUND", {"TRADE_STATE_ERROR", "TRADE_STATUS_ERROR", "订单已有退款,不能撤销"}}}
        Private ReadOnly sFile As String

        Public Sub New(ByVal sGateway As String)
            sFile = sGateway & ".txt"
        End Sub

        ''' <summary>n random digits, for trade and order numbers.</summary>
        Public Shared Function Digits(ByVal n As Integer) As String
            SyncLock oRnd
                Return String.Concat(Enumerable.Range(0, n).Select(Function(i) oRnd.Next(10).ToString))
            End SyncLock
        End Function

        Private Function Load() As List(Of PayOrder)
            Dim oList As New List(Of PayOrder)
            Dim sPath As String = Path.Combine(sDir, sFile)
            If Not File.Exists(sPath) Then Return oList
            For Each sLine In File.ReadAllLines(sPath)
                Dim s = sLine.Split(ControlChars.Tab)
                If s.Length < 8 Then Continue For
                oList.Add(New PayOrder With {.Od = s(0), .Td = s(1), .Code = s(2), .Buyer = s(3),
                    .Je = Decimal.Parse(s(4), CultureInfo.InvariantCulture), .Refunded = Decimal.Parse(s(5), CultureInfo.InvariantCulture),
                    .Revoked = s(6) = "1", .PayTime = Date.ParseExact(s(7), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)})
            Next
            Return oList
        End Function

        Private Sub Save(ByVal oList As List(Of PayOrder))
            Directory.CreateDirectory(sDir)
            File.WriteAllLines(Path.Combine(sDir, sFile), oList.Select(Function(o) String.Join(ControlChars.Tab, o.Od, o.Td, o.Code, o.Buyer,
                o.Je.ToString(CultureInfo.InvariantCulture), o.Refunded.ToString(CultureInfo.InvariantCulture),
                If(o.Revoked, "1", "0"), o.PayTime.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture))))
        End Sub

        Private Shared Function FindIn(ByVal oList As List(Of PayOrder), ByVal sNo As String) As PayOrder
            Return oList.Find(Function(o) sNo <> "" AndAlso (o.Od = sNo OrElse o.Td = sNo))
        End Function

        ''' <summary>
        ''' Records a payment of nJe under the order number sOd when sCode matches the gateway's code
        ''' pattern and was never used; the new trade number is sTdHead, the time and eight digits.
        ''' </summary>
        Public Function Pay(ByVal sOd As String, ByVal sCode As String, ByVal sCodePattern As String, ByVal nJe As Decimal,
                            ByVal sTdHead As String, ByVal sBuyerHead As String, ByRef oOrder As PayOrder) As String()
            SyncLock oLock
                Dim oList = Load()
                If Not Regex.IsMatch(If(sCode, ""), sCodePattern) Then Return Errs("AUTH_CODE_INVALID")
                If oList.Exists(Function(o) o.Code = sCode) Then Return Errs("AUTH_CODE_USED")
                If nJe <= 0 OrElse String.IsNullOrEmpty(sOd) Then Return Errs("PARAM_ERROR")
                If oList.Exists(Function(o) o.Od = sOd) Then Return Errs("OUT_TRADE_NO_USED")
                oOrder = New PayOrder With {.Od = sOd, .Code = sCode, .Je = nJe, .PayTime = Date.Now,
                    .Td = sTdHead & Format(Date.Now, "yyyyMMddHHmmss") & Digits(8), .Buyer = sBuyerHead & Right(sCode, 12)}
                oList.Add(oOrder)
                Save(oList)
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Finds the order by its order number or trade number.</summary>
        Public Function Seek(ByVal sNo As String, ByRef oOrder As PayOrder) As String()
            SyncLock oLock
                oOrder = FindIn(Load(), sNo)
                Return If(oOrder Is Nothing, Errs("ORDER_NOT_EXIST"), Nothing)
            End SyncLock
        End Function

        ''' <summary>Refunds nJe of the order, at most what is paid and not yet refunded.</summary>
        Public Function Refund(ByVal sNo As String, ByVal nJe As Decimal, ByRef oOrder As PayOrder) As String()
            SyncLock oLock
                Dim oList = Load()
                oOrder = FindIn(oList, sNo)
                If oOrder Is Nothing Then Return Errs("ORDER_NOT_EXIST")
                If oOrder.Revoked Then Return Errs("TRADE_CLOSED")
                If nJe <= 0 OrElse nJe > oOrder.Je - oOrder.Refunded Then Return Errs("REFUND_FEE_INVALID")
                oOrder.Refunded += nJe
                Save(oList)
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Revokes (cancels) a paid order with no refund on it, giving the whole payment back.</summary>
        Public Function Revoke(ByVal sNo As String, ByRef oOrder As PayOrder) As String()
            SyncLock oLock
                Dim oList = Load()
                oOrder = FindIn(oList, sNo)
                If oOrder Is Nothing Then Return Errs("ORDER_NOT_EXIST")
                If oOrder.Revoked Then Return Errs("TRADE_CLOSED")
                If oOrder.Refunded > 0 Then Return Errs("TRADE_HAS_REFUND")
                oOrder.Revoked = True
                Save(oList)
                Return Nothing
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Plain dialog reading a code typed or scanned (a scanner types the digits and Enter): Enter or
    ''' 确定 accepts it; Esc, 取消 or the caller's cancel key (a key code) gives "".
    ''' </summary>
    Public Class frm_Code
        Inherits Form
        Public nCancKey As Integer = -1
        Protected ReadOnly lab_Show As New Label With {.Location = New Point(12, 9), .Size = New Size(336, 40)}
        Private ReadOnly text_Code As New TextBox With {.Location = New Point(12, 52), .Width = 336}

        Public Sub New()
            Dim butt_Ok As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Location = New Point(192, 84)}
            Dim butt_Canc As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(273, 84)}
            Controls.AddRange(New Control() {lab_Show, text_Code, butt_Ok, butt_Canc})
            AcceptButton = butt_Ok
            CancelButton = butt_Canc
            ClientSize = New Size(360, 118)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            MaximizeBox = False
            MinimizeBox = False
            KeyPreview = True
        End Sub

        ''' <summary>The code entered; "" when cancelled.</summary>
        Public ReadOnly Property sCode As String
            Get
                Return If(DialogResult = DialogResult.OK, text_Code.Text.Trim, "")
            End Get
        End Property

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If CInt(e.KeyCode) = nCancKey Then DialogResult = DialogResult.Cancel
            MyBase.OnKeyDown(e)
        End Sub

        Public Shared Function Ask(ByVal sTitle As String, ByVal sPrompt As String, ByVal nCancKey As Integer) As String
            Using f As New frm_Code With {.Text = sTitle, .nCancKey = nCancKey}
                f.lab_Show.Text = sPrompt
                f.ShowDialog()
                Return f.sCode
            End Using
        End Function
    End Class

    ''' <summary>Plain message dialog; it closes on 确定 or by itself after three seconds.</summary>
    Public Class frm_Note
        Inherits Form
        Private ReadOnly lab_Text As New Label With {.Location = New Point(12, 9), .Size = New Size(336, 96)}
        Private WithEvents oTimer As New System.Windows.Forms.Timer With {.Interval = 3000}

        Public Sub New()
            Dim butt_Ok As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Location = New Point(273, 110)}
            Controls.AddRange(New Control() {lab_Text, butt_Ok})
            AcceptButton = butt_Ok
            CancelButton = butt_Ok
            ClientSize = New Size(360, 144)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            MaximizeBox = False
            MinimizeBox = False
        End Sub

        Public Sub ShowNote(ByVal sText As String, ByVal sTitle As String, ByVal nAlign As ContentAlignment)
            Text = sTitle
            lab_Text.Text = sText
            lab_Text.TextAlign = nAlign
            oTimer.Start()
            ShowDialog()
            oTimer.Stop()
            Dispose()
        End Sub

        Private Sub oTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles oTimer.Tick
            Close()
        End Sub
    End Class

    ''' <summary>Plain progress dialog: once shown it runs DoWork under its message and closes.</summary>
    Public MustInherit Class frm_Busy
        Inherits Form
        Protected ReadOnly lab_Show As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

        Public Sub New()
            Controls.Add(lab_Show)
            ClientSize = New Size(360, 90)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            ControlBox = False
        End Sub

        Protected MustOverride Sub DoWork()

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            Refresh()
            DoWork()
            Close()
        End Sub
    End Class

End Namespace
