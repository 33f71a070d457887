' Stand-in for the Alipay gateway SDK, version 2 (Alipay_Class_V2): orders kept in the ledger PayStandIn.PayLedger ("alipay", shared with AliPayClass).
Imports System.Globalization
Imports PayStandIn

Namespace Alipay_Class_V2

    ''' <summary>The merchant settings the till assigns.</summary>
    Public NotInheritable Class alipay_Config_V2
        Public Shared app_Id As String = ""
        Public Shared privateKeyPem As String = ""
        Public Shared seller_id As String = ""
        Public Shared app_auth_token As String = ""
    End Class

    Public Class Alipay_Goods_Detail_V2
        Public goods_id As String = ""
        Public alipay_goods_id As String = ""
        Public goods_name As String = ""
        Public goods_category As String = ""
        Public body As String = ""
        Public quantity As Decimal
        Public price As Decimal
    End Class

    Public Class Alipay_Order_Para_V2
        Public out_trade_no As String = ""
    End Class

    ''' <summary>A trade as the gateway reports it; trade_no stays Nothing when no trade was made.</summary>
    Public Class Alipay_Trade_V2
        Public out_trade_no As String = ""
        Public trade_no As String
        Public buyer_user_id As String = ""
        ''' <summary>In yuan, e.g. "38.50".</summary>
        Public total_amount As String = ""
        ''' <summary>TRADE_SUCCESS, or TRADE_CLOSED when revoked or wholly refunded.</summary>
        Public trade_status As String = ""
        ''' <summary>yyyy-MM-dd HH:mm:ss.</summary>
        Public send_pay_date As String = ""

        Friend Sub Fill(ByVal o As PayOrder)
            If o Is Nothing Then Return
            out_trade_no = o.Od
            trade_no = o.Td
            buyer_user_id = o.Buyer
            total_amount = o.Je.ToString("0.00", CultureInfo.InvariantCulture)
            trade_status = If(o.Closed, "TRADE_CLOSED", "TRADE_SUCCESS")
            send_pay_date = o.PayTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Sub
    End Class

    ''' <summary>The gateway's answer: code 10000 is success, else sub_code and sub_msg tell why.</summary>
    Public Class Alipay_Response_V2
        Public code As String = ""
        Public msg As String = ""
        Public sub_code As String = ""
        Public sub_msg As String = ""

        Public ReadOnly Property isError As Boolean
            Get
                Return code <> "10000"
            End Get
        End Property

        Public ReadOnly Property error_String As String
            Get
                Return If(isError, sub_msg & "(" & sub_code & ")", msg)
            End Get
        End Property

        Friend Sub Answer(ByVal sErr As String())
            If sErr Is Nothing Then
                code = "10000"
                msg = "Success"
            Else
                code = "40004"
                msg = "Business Failed"
                sub_code = "ACQ." & sErr(1)
                sub_msg = sErr(2)
            End If
        End Sub
    End Class

    Public Class Alipay_return_Pay
        Inherits Alipay_Response_V2
        Public alipay_trade_pay_response As New Alipay_Trade_V2

        ''' <summary>True while the buyer has still to confirm (code 10003).</summary>
        Public ReadOnly Property is_WaitPay As Boolean
            Get
                Return code = "10003"
            End Get
        End Property
    End Class

    Public Class Alipay_return_Seek
        Inherits Alipay_Response_V2
        Public alipay_trade_query_response As New Alipay_Trade_V2

        ''' <summary>"OK" when the trade is paid and not wholly refunded, else why not.</summary>
        Public Function is_Can_refund() As String
            If isError Then Return error_String
            If alipay_trade_query_response.trade_status = "TRADE_SUCCESS" Then Return "OK"
            Return "交易状态:" & alipay_trade_query_response.trade_status
        End Function

        Public ReadOnly Property Is_Can_Cancel As String
            Get
                Return is_Can_refund()
            End Get
        End Property
    End Class

    ''' <summary>The answers of one call on AliPay_Order_V2 and the order they are about.</summary>
    Public Class Alipay_Return_V2
        Public Pay_Return As New Alipay_return_Pay
        Public Seek_Return As New Alipay_return_Seek
        Public Refund_Return As New Alipay_Response_V2
        Public Canc_Return As New Alipay_Response_V2
        Friend oOrder As PayOrder

        Public ReadOnly Property out_trad_no As String
            Get
                Return If(oOrder Is Nothing, "", oOrder.Od)
            End Get
        End Property

        Public Function trade_no() As String
            Return If(oOrder Is Nothing, "", oOrder.Td)
        End Function

        Public Function payer() As String
            Return If(oOrder Is Nothing, "", oOrder.Buyer)
        End Function
    End Class

    ''' <summary>Alipay orders: pay, query, refund and cancel; p_Return holds the last answer.</summary>
    Public Class AliPay_Order_V2
        Public oPara_Order As New Alipay_Order_Para_V2
        Public p_Return As Alipay_Return_V2
        Private ReadOnly oLedger As New PayLedger("alipay")

        ''' <summary>Asks the cashier for an order number.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Return frm_Code.Ask("支付宝", "请扫描或输入订单号")
            End Get
        End Property

        ''' <summary>As the other Make_Order, answering "OK" or the refusal and the answer in oReturn.</summary>
        Public Function Make_Order(ByRef oReturn As Alipay_Return_V2, ByVal oGoods As List(Of Alipay_Goods_Detail_V2), ByVal sAuth_code As String,
                                   ByVal sSubject As String, ByVal sAlipay_store_id As String, ByVal nJe As Decimal, ByVal sStore_id As String,
                                   ByVal sTerminal_id As String, ByVal sOperator_id As String, ByRef sOut_trade_no As String,
                                   ByVal sBody As String, ByVal sExtend As String, ByVal sOd_Head As String) As String
            oReturn = Make_Order(oGoods, sAuth_code, sSubject, sAlipay_store_id, nJe, sStore_id, sTerminal_id, sOperator_id, sOut_trade_no, sBody, sExtend, sOd_Head)
            Return If(oReturn.Pay_Return.isError, oReturn.Pay_Return.error_String, "OK")
        End Function

        ''' <summary>
        ''' Pays nJe with the customer's code (16-24 digits, 25-30 first) under a new order number,
        ''' sOd_Head, the store and the time, handed back in sOut_trade_no.
        ''' </summary>
        Public Function Make_Order(ByVal oGoods As List(Of Alipay_Goods_Detail_V2), ByVal sAuth_code As String, ByVal sSubject As String,
                                   ByVal sAlipay_store_id As String, ByVal nJe As Decimal, ByVal sStore_id As String, ByVal sTerminal_id As String,
                                   ByVal sOperator_id As String, ByRef sOut_trade_no As String, ByVal sBody As String, ByVal sExtend As String,
                                   ByVal sOd_Head As String) As Alipay_Return_V2
            sOut_trade_no = sOd_Head & sStore_id & Format(Date.Now, "yyyyMMddHHmmssfff")
            oPara_Order.out_trade_no = sOut_trade_no
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Pay(sOut_trade_no, sAuth_code, "^(2[5-9]|30)\d{14,22}$", nJe, "", "2088", o)
            p_Return = New Alipay_Return_V2 With {.oOrder = o}
            p_Return.Pay_Return.Answer(sErr)
            p_Return.Pay_Return.alipay_trade_pay_response.out_trade_no = sOut_trade_no
            p_Return.Pay_Return.alipay_trade_pay_response.Fill(o)
            Return p_Return
        End Function

        Public Function Seek_Order(ByVal sOut_trade_no As String) As Alipay_Return_V2
            Dim o As PayOrder = Nothing
            p_Return = New Alipay_Return_V2
            p_Return.Seek_Return.Answer(oLedger.Seek(sOut_trade_no, o))
            p_Return.oOrder = o
            p_Return.Seek_Return.alipay_trade_query_response.Fill(o)
            Return p_Return
        End Function

        Public Function refund_Order(ByVal sOut_trade_no As String, ByVal nJe As Decimal, ByVal sStore_id As String,
                                     ByVal sTerminal_id As String, ByVal sOperator_id As String) As Alipay_Return_V2
            Dim o As PayOrder = Nothing
            p_Return = New Alipay_Return_V2
            p_Return.Refund_Return.Answer(oLedger.Refund(sOut_trade_no, nJe, o))
            p_Return.oOrder = o
            Return p_Return
        End Function

        Public Function Canc_Order(ByVal sOut_trade_no As String) As Alipay_Return_V2
            Dim o As PayOrder = Nothing
            p_Return = New Alipay_Return_V2
            p_Return.Canc_Return.Answer(oLedger.Revoke(sOut_trade_no, o))
            p_Return.oOrder = o
            Return p_Return
        End Function

        ''' <summary>Queries sOut_trade_no (or oPara_Order.out_trade_no): "OK" when it is paid, else why not.</summary>
        Public Function Seek_Pay_Err(Optional ByVal sOut_trade_no As String = "") As String
            Return Seek_Order(If(sOut_trade_no <> "", sOut_trade_no, oPara_Order.out_trade_no)).Seek_Return.is_Can_refund()
        End Function
    End Class

    Public NotInheritable Class Tools_V2
        ''' <summary>Asks the cashier for the order number to refund nJe from.</summary>
        Public Shared Sub getBackOrder(ByRef sOut_trade_no As String, ByVal nJe As Decimal, ByVal nCancKey As Integer)
            sOut_trade_no = frm_Code.Ask("支付宝退款", "退款 " & Format(Math.Abs(nJe), "0.00") & " 元  请扫描或输入原订单号", nCancKey)
        End Sub

        Public Shared Sub showMessage(ByVal sText As String, ByVal nIcon As frm_Message.Message_Icon, ByVal sTitle As String,
                                      Optional ByVal nAlign As ContentAlignment = ContentAlignment.MiddleCenter)
            Call New frm_Message().ShowNote(sText, sTitle, nAlign)
        End Sub
    End Class

    Public Class frm_Message
        Inherits frm_Note
        Public Enum Message_Icon
            i6_OK = 6
            i7_WARNING = 7
            Err
            Error_
        End Enum
    End Class

    ''' <summary>Waits for the customer: asks the gateway about the order OD; P_Return "OK" when it is paid.</summary>
    Public Class frm_wait_Pay
        Inherits frm_Busy
        Public oALI As AliPay_Order_V2
        Public Je As Decimal
        Public OD As String = ""
        Public TD As String = ""
        Public UD As String = ""
        Public P_Return As String = ""

        Public Sub New()
            Text = "支付宝"
            lab_Show.Text = "正在等待顾客确认支付..."
        End Sub

        Protected Overrides Sub DoWork()
            P_Return = oALI.Seek_Pay_Err(OD)
        End Sub
    End Class

    ''' <summary>Cancels the order OD at the gateway; P_Return "OK" when cancelled, else why not.</summary>
    Public Class frm_Canc_Pay
        Inherits frm_wait_Pay

        Public Sub New()
            Text = "支付宝撤销"
            lab_Show.Text = "正在撤销订单..."
        End Sub

        Protected Overrides Sub DoWork()
            Dim r = oALI.Canc_Order(OD)
            P_Return = If(r.Canc_Return.isError, r.Canc_Return.error_String, "OK")
        End Sub
    End Class

End Namespace
