' Stands in for the China Merchants Bank scan-code payment SDK (namespace CMB_Pay): pay, refund and query against its own ledger file.
Imports StubLedger

Namespace CMB_Pay

    Public Class CMB_Pay_Para
        Public mid As String = ""
        Public aid As String = ""
        Public privateKeyPem As String = ""
        Public merNo As String = ""
        Public strNo As String = ""
        Public skj As String = ""
        Public tagCode As String = ""
        Public amount As String = ""
        Public refundAmt As Decimal = 0
        Public merOrderNo As String = ""
    End Class

    Public Class goods_item
        Public productId As String = ""
        Public productName As String = ""
        Public productAmt As Double = 0
        Public quantity As Double = 0
    End Class

    Public Class goods
        Public terminalNo As String = ""
        Public detail As New List(Of goods_item)
    End Class

    Public Class CMB_Seek_Body
        Public merOrderNo As String = ""
        Public cmbOrderNo As String = ""
        Public orderDate As String = ""
        Public totalAmt As String = "0"
    End Class

    ''' <summary>The bank's answer; respCode "SUCCESS" is success.</summary>
    Public Class CMB_Seek_Return
        Public respCode As String = ""
        Public respMsg As String = ""
        Public body As New CMB_Seek_Body

        Friend Sub New(ByVal sCode As String, ByVal sMsg As String, ByVal o As LedgerOrder)
            respCode = sCode
            respMsg = sMsg
            If o Is Nothing Then Return
            body.merOrderNo = o.OutNo
            body.cmbOrderNo = o.Id
            body.orderDate = o.Time
            body.totalAmt = o.Amt.ToString
        End Sub

        Public Function is_Success() As Boolean
            Return respCode = "SUCCESS"
        End Function

        Public Function err_msg() As String
            Return If(is_Success(), "", "招行支付:" & respMsg & "(" & respCode & ")")
        End Function
    End Class

    Public Class CMB_Pay_Class
        Public oPay_Para As New CMB_Pay_Para
        Public p_Seek_Return As CMB_Seek_Return
        Private ReadOnly oLedger As New Ledger("CMB_Pay")

        ''' <summary>The merchant order number of the last order taken on this till, "" if none.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Dim o = oLedger.Last
                Return If(o Is Nothing, "", o.OutNo)
            End Get
        End Property

        ''' <summary>Charges oPay_Para.amount cents to sCode under a new merOrderNo; the answer is left in p_Seek_Return.</summary>
        Public Sub CMB_Pay(ByVal oGoods As goods, ByVal sCode As String)
            Dim nAmt As Long = CLng(Val(oPay_Para.amount))
            oPay_Para.merOrderNo = oPay_Para.strNo & oPay_Para.skj & Format(Date.Now, "yyyyMMddHHmmssfff")
            If Not Ledger.IsCode(sCode) Then
                p_Seek_Return = New CMB_Seek_Return("AUTH_CODE_INVALID", "付款码无效", Nothing)
            ElseIf oLedger.CodeUsed(sCode) Then
                p_Seek_Return = New CMB_Seek_Return("AUTH_CODE_USED", "付款码已使用", Nothing)
            ElseIf nAmt <= 0 Then
                p_Seek_Return = New CMB_Seek_Return("AMOUNT_INVALID", "金额无效", Nothing)
            Else
                p_Seek_Return = New CMB_Seek_Return("SUCCESS", "支付成功", oLedger.Add("CMB", oPay_Para.merOrderNo, sCode, nAmt))
            End If
        End Sub

        ''' <summary>Refunds oPay_Para.refundAmt cents of oPay_Para.merOrderNo, asked for when "".</summary>
        Public Sub CMB_Refund()
            Dim sOd As String = oPay_Para.merOrderNo
            If sOd = "" Then sOd = InputForm.Ask("招行支付", "请扫描原订单号(退货码):", oPay_Para.refundAmt / 100)
            Dim o = oLedger.Find(sOd)
            Dim sErr As String = oLedger.Refund(o, CLng(oPay_Para.refundAmt))
            p_Seek_Return = If(sErr = "", New CMB_Seek_Return("SUCCESS", "退款成功", o), New CMB_Seek_Return("REFUND_FAIL", sErr, o))
        End Sub

        ''' <summary>Queries sOd, or oPay_Para.merOrderNo when sOd is ""; "OK" when it is paid.</summary>
        Public Function Seek_Pay_Err(ByVal sOd As String) As String
            Dim o = oLedger.Find(If(sOd = "", oPay_Para.merOrderNo, sOd))
            If o Is Nothing Then
                p_Seek_Return = New CMB_Seek_Return("ORDER_NOT_EXIST", "订单不存在", Nothing)
            ElseIf o.State <> "PAID" Then
                p_Seek_Return = New CMB_Seek_Return("ORDER_CLOSED", "订单已关闭", o)
            Else
                p_Seek_Return = New CMB_Seek_Return("SUCCESS", "支付成功", o)
                Return "OK"
            End If
            Return p_Seek_Return.respCode & " " & p_Seek_Return.respMsg
        End Function
    End Class

    Public NotInheritable Class CMB_Tools
        Public Shared Sub showMessage(ByVal sMsg As String, ByVal eIcon As frm_Message.Message_Icon, ByVal sTitle As String, ByVal eAlign As ContentAlignment)
            Ledger.ShowMsg(sMsg, sTitle)
        End Sub
    End Class

    Public NotInheritable Class frm_Message
        Public Enum Message_Icon
            [Error]
            Warn
            错误
            警告
        End Enum
    End Class
End Namespace
