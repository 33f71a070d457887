' Stand-in support shared by the stand-ins for the payment gateway SDKs and terminals AliPayClass, Alipay_Class_V2, WeiXinPayClass, QQPayClass, YLPay, YL_Face_Pay, CMB_Pay, China_UMS, MiYa_Pay, TonLinkPay, WFT_Class and WanJiKA_Class: the order ledger and the plain dialogs.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports MicrocodeShared.MicrocodeStrIoClass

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

        ''' <summary>Revoked, or refunded in full: the order no longer pays anything.</summary>
        Public Function Closed() As Boolean
            Return Revoked OrElse Refunded >= Je
        End Function

        ''' <summary>The amount in fen.</summary>
        Public Function Fen() As Long
            Return CLng(Je * 100)
        End Function

        ''' <summary>The time paid, yyyyMMddHHmmss.</summary>
        Public Function Stamp() As String
            Return PayTime.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' A gateway's orders, kept in the file &lt;folder&gt;/&lt;gateway&gt;.txt (one tab-separated order a line), so
    ''' that a later run finds them. The folder is the key Dir of the section [PayLedger] in StandIn.Ini
    ''' beside the program, by default PayLedger there. Each call answers Nothing when done, or the
    ''' refusal as {WeChat/QQ err_code, Alipay error code, message}.
    ''' </summary>
    Public Class PayLedger
        ''' <summary>A scanned pay code: 16 to 24 digits.</summary>
        Public Const sScanCode As String = "^[0-9]{16,24}$"
        ''' <summary>A bank card number read by a terminal: 12 to 19 digits.</summary>
        Public Const sCardNo As String = "^[0-9]{12,19}$"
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

        ''' <summary>The path of the file sName in the ledger folder, made when missing.</summary>
        Public Shared Function InDir(ByVal sName As String) As String
            Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
            Dim sDir As String = Path.Combine(sBase, GetS.RIni(Path.Combine(sBase, "StandIn.Ini"), "PayLedger", "Dir", "PayLedger"))
            Directory.CreateDirectory(sDir)
            Return Path.Combine(sDir, sName)
        End Function

        ''' <summary>n random digits, for trade and order numbers.</summary>
        Public Shared Function Digits(ByVal n As Integer) As String
            SyncLock oRnd
                Return String.Concat(Enumerable.Range(0, n).Select(Function(i) oRnd.Next(10).ToString))
            End SyncLock
        End Function

        ''' <summary>The refusal's message, "" when done.</summary>
        Public Shared Function Msg(ByVal sErr As String()) As String
            Return If(sErr Is Nothing, "", sErr(2))
        End Function

        ''' <summary>
        ''' A gateway's own code for a refusal of Pay, from sCodes given for a bad code, a used code,
        ''' a bad amount or order number and a used order number (the last given serves for the rest).
        ''' </summary>
        Public Shared Function CodeOf(ByVal sErr As String(), ByVal ParamArray sCodes() As String) As String
            Return sCodes(Math.Min(Array.IndexOf({"AUTH_CODE_INVALID", "AUTHCODEEXPIRE", "PARAM_ERROR", "OUT_TRADE_NO_USED"}, sErr(0)), sCodes.Length - 1))
        End Function

        ''' <summary>A card number or code shown with all but its first and last four characters hidden.</summary>
        Public Shared Function Mask(ByVal s As String) As String
            If s.Length <= 8 Then Return s
            Return s.Substring(0, 4) & New String("*"c, s.Length - 8) & s.Substring(s.Length - 4)
        End Function

        Private Function Load() As List(Of PayOrder)
            Dim oList As New List(Of PayOrder)
            Dim sPath As String = InDir(sFile)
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
            File.WriteAllLines(InDir(sFile), oList.Select(Function(o) String.Join(ControlChars.Tab, o.Od, o.Td, o.Code, o.Buyer,
                o.Je.ToString(CultureInfo.InvariantCulture), o.Refunded.ToString(CultureInfo.InvariantCulture),
                If(o.Revoked, "1", "0"), o.Stamp)))
        End Sub

        Private Shared Function FindIn(ByVal oList As List(Of PayOrder), ByVal sNo As String) As PayOrder
            sNo = Trim(sNo)
            Return oList.Find(Function(o) sNo <> "" AndAlso (o.Od = sNo OrElse o.Td = sNo))
        End Function

        ''' <summary>
        ''' Records a payment of nJe under the order number sOd when sCode matches the gateway's code
        ''' pattern and, for a one-time code (bOnce), was never used; the new trade number is sTdHead,
        ''' the time and eight digits. A terminal gives sOd Nothing: the order then gets the next
        ''' six-digit voucher number of the ledger.
        ''' </summary>
        Public Function Pay(ByVal sOd As String, ByVal sCode As String, ByVal sCodePattern As String, ByVal nJe As Decimal,
                            ByVal sTdHead As String, ByVal sBuyerHead As String, ByRef oOrder As PayOrder, Optional ByVal bOnce As Boolean = True) As String()
            SyncLock oLock
                Dim oList = Load()
                If sOd Is Nothing Then sOd = (oList.Count + 1).ToString("000000")
                If Not Regex.IsMatch(If(sCode, ""), sCodePattern) Then Return Errs("AUTH_CODE_INVALID")
                If bOnce AndAlso oList.Exists(Function(o) o.Code = sCode) Then Return Errs("AUTH_CODE_USED")
                If nJe <= 0 OrElse sOd = "" Then Return Errs("PARAM_ERROR")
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

        ''' <summary>The last order taken; an empty one when there is none.</summary>
        Public Function Last() As PayOrder
            SyncLock oLock
                Return If(Load().LastOrDefault, New PayOrder)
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
    ''' Plain dialog reading a code typed or scanned (a scanner types the digits and Enter) under Prompt
    ''' and the amount Je (none when 0): Enter or 确定 accepts it; Esc, 取消 or the caller's cancel key
    ''' (a key code) gives "".
    ''' </summary>
    Public Class frm_Code
        Inherits Form
        Public nCancKey As Integer = -1
        Public Je As Decimal
        Public Prompt As String = "请扫描或输入:"
        Private ReadOnly lab_Show As New Label With {.Location = New Point(12, 9), .Size = New Size(336, 40)}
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
        Public ReadOnly Property sDynamic_Id As String
            Get
                Return If(DialogResult = DialogResult.OK, text_Code.Text.Trim, "")
            End Get
        End Property

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            lab_Show.Text = Prompt & If(Je = 0, "", vbCrLf & "金额: " & Format(Je, "0.00"))
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If CInt(e.KeyCode) = nCancKey Then DialogResult = DialogResult.Cancel
            MyBase.OnKeyDown(e)
        End Sub

        Public Shared Function Ask(ByVal sTitle As String, ByVal sPrompt As String, Optional ByVal nCancKey As Integer = -1, Optional ByVal nJe As Decimal = 0) As String
            Using f As New frm_Code With {.Text = sTitle, .Prompt = sPrompt, .nCancKey = nCancKey, .Je = nJe}
                f.ShowDialog()
                Return f.sDynamic_Id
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
