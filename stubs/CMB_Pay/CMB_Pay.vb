' Stands in for the China Merchants Bank scan-code payment SDK (namespace CMB_Pay): pay, refund and query against its own ledger file.
Imports PayStandIn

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

        Friend Sub New(ByVal sCode As String, ByVal sMsg As String, ByVal o As PayOrder)
            respCode = sCode
            respMsg = sMsg
            If o Is Nothing Then Return
            body.merOrderNo = o.Od
            body.cmbOrderNo = o.Td
            body.orderDate = o.Stamp
            body.totalAmt = o.Fen.ToString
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
        Private ReadOnly oLedger As New PayLedger("CMB_Pay")

        ''' <summary>The merchant order number of the last order taken on this till, "" if none.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Return oLedger.Last.Od
            End Get
        End Property

        ''' <summary>Charges oPay_Para.amount cents to sCode under a new merOrderNo; the answer is left in p_Seek_Return.</summary>
        Public Sub CMB_Pay(ByVal oGoods As goods, ByVal sCode As String)
            oPay_Para.merOrderNo = oPay_Para.strNo & oPay_Para.skj & Format(Date.Now, "yyyyMMddHHmmssfff")
            Dim o As PayOrder = Nothing
            ' oGoods is never used in this stub, and the charge is only recorded in the local
            ' ledger file, with no call to the bank.
            Dim sErr = oLedger.Pay(oPay_Para.merOrderNo, sCode, PayLedger.sScanCode, CLng(Val(oPay_Para.amount)) / 100D, "CMB", "", o)
            p_Seek_Return = If(sErr Is Nothing, New CMB_Seek_Return("SUCCESS", "支付成功", o),
                               New CMB_Seek_Return(PayLedger.CodeOf(sErr, "AUTH_CODE_INVALID", "AUTH_CODE_USED", "AMOUNT_INVALID"), sErr(2), Nothing))
        End Sub

        ''' <summary>Refunds oPay_Para.refundAmt cents of oPay_Para.merOrderNo, asked for when "".</summary>
        Public Sub CMB_Refund()
            Dim sOd As String = oPay_Para.merOrderNo
            If sOd = "" Then sOd = frm_Code.Ask("招行支付", "请扫描原订单号(退货码):", nJe:=oPay_Para.refundAmt / 100)
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Refund(sOd, CLng(oPay_Para.refundAmt) / 100D, o)
            p_Seek_Return = If(sErr Is Nothing, New CMB_Seek_Return("SUCCESS", "退款成功", o), New CMB_Seek_Return("REFUND_FAIL", sErr(2), o))
        End Sub

        ''' <summary>Queries sOd, or oPay_Para.merOrderNo when sOd is ""; "OK" when it is paid.</summary>
        Public Function Seek_Pay_Err(ByVal sOd As String) As String
            Dim o As PayOrder = Nothing
            If oLedger.Seek(If(sOd = "", oPay_Para.merOrderNo, sOd), o) IsNot Nothing Then
                p_Seek_Return = New CMB_Seek_Return("ORDER_NOT_EXIST", "订单不存在", Nothing)
            ElseIf o.Closed Then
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
            Call New frm_Note().ShowNote(sMsg, sTitle, eAlign)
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
