' Stand-in for the QQ Wallet payment gateway SDK (QQPayClass): orders kept in the ledger PayStandIn.PayLedger ("qqpay").
Imports PayStandIn

Namespace QQPayClass

    Public Class QQ_OrderInfo
        Public bargainor_id As String = ""
        Public Key As String = ""
        Public partner As String = ""
        Public op_user_id As String = ""
        Public op_user_passwd As String = ""
        Public sp_device_id As String = ""
        Public MD As String = ""
        Public JQH As String = ""
        Public ABZ As String = ""
        Public sp_billno As String = ""
        Public out_trade_no As String = ""
        Public auth_code As String = ""
        Public desc As String = ""
        ''' <summary>In fen.</summary>
        Public total_fee As Integer
        Public refund_fee As Integer
    End Class

    ''' <summary>The gateway's answer; result_code SUCCESS, or FAIL with err_code and err_code_des.</summary>
    Public Class QQ_ReturnCode_Pay
        Public result_code As String = ""
        Public err_code As String = ""
        Public err_code_des As String = ""
        Public sp_billno As String = ""
        Public out_trade_no As String = ""
        Public out_refund_no As String = ""
        Public transaction_id As String = ""
        Public bank_type As String = ""
        Public bank_billno As String = ""
        Public buyer_alias As String = ""
    End Class

    ''' <summary>One QQ Wallet order: fill orderInfo, then post; oReturn_Pay holds the answer.</summary>
    Public Class QQ_Order_Pay
        Public orderInfo As New QQ_OrderInfo
        Public oReturn_Pay As QQ_ReturnCode_Pay
        Private ReadOnly oLedger As New PayLedger("qqpay")

        ''' <summary>A new order number: store, till, ten digits of time and four random digits.</summary>
        Public Sub Make_sp_billno()
            orderInfo.sp_billno = orderInfo.MD & orderInfo.JQH & Format(Date.Now, "yyMMddHHmm") & PayLedger.Digits(4)
        End Sub

        ''' <summary>Pays orderInfo.total_fee with the customer's code (18 digits, 91 first): "OK" or the refusal.</summary>
        Public Function PostQQ_Pay(ByVal sAuth_code As String) As String
            Dim o As PayOrder = Nothing
            orderInfo.auth_code = sAuth_code
            Return Answer(oLedger.Pay(orderInfo.out_trade_no, sAuth_code, "^91\d{16}$", orderInfo.total_fee / 100D, "1", "qq", o), o, "")
        End Function

        ''' <summary>
        ''' Refunds orderInfo.refund_fee of the order sOut_trade_no; when that is "" the cashier scans or
        ''' types it. nTotal_fee, the order's total, may be 0.
        ''' </summary>
        Public Function QQ_refund(ByVal sOut_trade_no As String, ByVal nTotal_fee As Integer) As String
            If sOut_trade_no = "" Then sOut_trade_no = frm_Code.Ask("QQ钱包退款", "请扫描或输入原订单号")
            If sOut_trade_no = "" Then Return "没有输入原订单号"
            Dim o As PayOrder = Nothing
            Return Answer(oLedger.Refund(sOut_trade_no, orderInfo.refund_fee / 100D, o), o, "R" & Format(Date.Now, "yyyyMMddHHmmssfff"))
        End Function

        ''' <summary>Queries the order orderInfo.out_trade_no: "OK" when it is paid, else why not.</summary>
        Friend Function Seek_Pay() As String
            Dim o As PayOrder = Nothing
            Dim s = Answer(oLedger.Seek(orderInfo.out_trade_no, o), o, "")
            If s = "OK" AndAlso (o.Revoked OrElse o.Refunded > 0) Then Return "订单已退款或撤销"
            Return s
        End Function

        Private Function Answer(ByVal sErr As String(), ByVal o As PayOrder, ByVal sRefund_no As String) As String
            oReturn_Pay = New QQ_ReturnCode_Pay
            With oReturn_Pay
                If sErr IsNot Nothing Then
                    .result_code = "FAIL"
                    .err_code = sErr(0)
                    .err_code_des = sErr(2)
                    Return .err_code_des & "(" & .err_code & ")"
                End If
                .result_code = "SUCCESS"
                .sp_billno = o.Od
                .out_trade_no = o.Od
                .out_refund_no = sRefund_no
                .transaction_id = o.Td
                .bank_type = "BALANCE"
                .bank_billno = o.Td
                .buyer_alias = o.Buyer
            End With
            Return "OK"
        End Function
    End Class

    Public NotInheritable Class QQTools
        Public Shared Sub showMessage(ByVal sText As String, ByVal nIcon As frm_Message.Message_Icon, ByVal sTitle As String,
                                      Optional ByVal nAlign As ContentAlignment = ContentAlignment.MiddleCenter)
            Call New frm_Message().ShowNote(sText, sTitle, nAlign)
        End Sub
    End Class

    Public Class frm_Message
        Inherits frm_Note
        Public Enum Message_Icon
            Warn
            [Error]
        End Enum
    End Class

    ''' <summary>Waits for the customer: asks the gateway about WOP's order; sReturn "OK" when it is paid.</summary>
    Public Class frm_wait_QQ_Pay
        Inherits frm_Busy
        Public WOP As QQ_Order_Pay
        Public sReturn As String = ""

        Public Sub New()
            Text = "QQ钱包"
            lab_Show.Text = "正在等待顾客确认支付..."
        End Sub

        Protected Overrides Sub DoWork()
            sReturn = WOP.Seek_Pay()
        End Sub
    End Class

End Namespace
