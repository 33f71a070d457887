' Stand-in for the Alipay gateway SDK, version 1 (AliPayClass): orders kept in the ledger PayStandIn.PayLedger ("alipay", shared with Alipay_Class_V2).
Imports PayStandIn

Namespace AliPayClass.com.Alipay
    ''' <summary>The merchant settings the till assigns.</summary>
    Public NotInheritable Class Config
        Public Shared Partner As String = ""
        Public Shared Key As String = ""
        Public Shared Seller_Id As String = ""
        Public Shared Seller_email As String = ""
        Public Shared Agent_id As String = ""
    End Class
End Namespace

Namespace AliPayClass

    Public Class Goods_Detail
        Public goodsId As String = ""
        Public goodsName As String = ""
        Public price As Decimal
        Public quantity As Decimal
    End Class

    ''' <summary>
    ''' The gateway's response: result_code ORDER_SUCCESS_PAY (payment) or SUCCESS (other calls), else
    ''' ORDER_FAIL / FAIL with detail_error_code and detail_error_des.
    ''' </summary>
    Public Class AliPayReaponse
        Public result_code As String = ""
        Public detail_error_code As String = ""
        Public detail_error_des As String = ""
        Public out_trade_no As String = ""
        Public trade_no As String = ""
        Public buyer_user_id As String = ""
        ''' <summary>TRADE_SUCCESS, or TRADE_CLOSED when revoked or wholly refunded.</summary>
        Public trade_status As String = ""
    End Class

    Public Class AliPayReturn
        Public Reaponse As New AliPayReaponse
        ''' <summary>The request id of a refund, set by the till.</summary>
        Public _BackJeOnlyid As String = ""
    End Class

    Public NotInheritable Class Tools
        Public Enum E_Get_Id_Mode
            退款编号
        End Enum

        Private Shared ReadOnly oLedger As New PayLedger("alipay")

        ''' <summary>Asks the cashier for an order number.</summary>
        Public Shared Function getDynamic_Id(ByVal nJe As Decimal, ByVal nMode As E_Get_Id_Mode, ByVal nCancKey As Integer) As String
            Return frm_Code.Ask("支付宝:" & nMode.ToString, "请扫描或输入订单编号", nCancKey)
        End Function

        ''' <summary>Asks the cashier for the order number to refund nJe from.</summary>
        Public Shared Sub getBackOrder(ByRef sOut_trade_no As String, ByVal nJe As Decimal, ByVal nCancKey As Integer)
            sOut_trade_no = frm_Code.Ask("支付宝退款", "退款 " & Format(Math.Abs(nJe), "0.00") & " 元  请扫描或输入原订单号", nCancKey)
        End Sub

        ''' <summary>An order number: sHead, sTag and nLen random digits.</summary>
        Public Shared Function getGuidString(ByVal sHead As String, ByVal nLen As Integer, ByVal sTag As String) As String
            Return sHead & sTag & PayLedger.Digits(nLen)
        End Function

        ''' <summary>Pays nJe under sOut_trade_no with the customer's code (16-24 digits, 25-30 first).</summary>
        Public Shared Function MakeOrder(ByVal oGoods As List(Of Goods_Detail), ByVal sAuth_code As String, ByVal sSubject As String,
                                         ByVal nJe As Decimal, ByVal sOut_trade_no As String, ByVal sStore_id As String, ByVal sTimeout As String,
                                         ByRef sTrade_no As String, ByRef sBuyer_id As String) As AliPayReturn
            Dim o As PayOrder = Nothing
            ' The goods list, subject, store id and timeout are never used in this stub, and the
            ' order is only written to the shared "alipay" ledger, with no call to Alipay. The
            ' result is ORDER_SUCCESS_PAY or ORDER_FAIL only, so the in-process state, where the
            ' buyer must still confirm the payment, never comes back.
            MakeOrder = Answer(oLedger.Pay(sOut_trade_no, sAuth_code, "^(2[5-9]|30)\d{14,22}$", nJe, "", "2088", o), o, "ORDER_SUCCESS_PAY", sTrade_no, sBuyer_id)
            MakeOrder.Reaponse.out_trade_no = sOut_trade_no
        End Function

        Public Shared Function SeekOrder(ByVal sOut_trade_no As String, ByVal sTrade_no As String, ByRef sRet_trade_no As String, ByRef sBuyer_id As String) As AliPayReturn
            Dim o As PayOrder = Nothing
            Return Answer(oLedger.Seek(If(sOut_trade_no <> "", sOut_trade_no, sTrade_no), o), o, "SUCCESS", sRet_trade_no, sBuyer_id)
        End Function

        Public Shared Function refundOrder(ByVal sOut_trade_no As String, ByVal sTrade_no As String, ByVal sOut_request_no As String, ByVal nJe As Decimal,
                                           ByVal sOperator_id As String, ByVal sReason As String, ByRef sRet_trade_no As String, ByRef sBuyer_id As String) As AliPayReturn
            Dim o As PayOrder = Nothing
            ' sOut_request_no, sOperator_id and sReason are ignored in this stub, and the refund
            ' is only booked in the ledger. Alipay's refund service, by contrast, uses the request
            ' number to tell separate partial refunds from a repeat of the same request.
            Return Answer(oLedger.Refund(If(sOut_trade_no <> "", sOut_trade_no, sTrade_no), nJe, o), o, "SUCCESS", sRet_trade_no, sBuyer_id)
        End Function

        Public Shared Function CancelOrder(ByVal sOut_trade_no As String, ByVal sTrade_no As String, ByVal sOperator_id As String,
                                           ByRef sRet_trade_no As String, ByRef sBuyer_id As String) As AliPayReturn
            Dim o As PayOrder = Nothing
            Return Answer(oLedger.Revoke(If(sOut_trade_no <> "", sOut_trade_no, sTrade_no), o), o, "SUCCESS", sRet_trade_no, sBuyer_id)
        End Function

        ''' <summary>Waits for the customer: asks the gateway about the order; "OK" when it is paid, else why not.</summary>
        Public Shared Function WaitPay_AliPay(ByVal sOut_trade_no As String, ByVal sTrade_no As String, ByVal sBuyer_id As String,
                                              ByVal nJe As Decimal, ByVal sOperator_id As String, ByVal nCancKey As Integer) As String
            Return getSeekState(SeekOrder(sOut_trade_no, sTrade_no, sTrade_no, sBuyer_id))
        End Function

        ''' <summary>"OK" for a payment made, else the refusal.</summary>
        Public Shared Function getErrString(ByVal r As AliPayReturn) As String
            Return Said(r, "ORDER_SUCCESS_PAY")
        End Function

        ''' <summary>"OK" for an order found paid and not wholly refunded, else why not.</summary>
        Public Shared Function getSeekState(ByVal r As AliPayReturn) As String
            Dim s = Said(r, "SUCCESS")
            If s = "OK" AndAlso r.Reaponse.trade_status <> "TRADE_SUCCESS" Then Return "交易状态:" & r.Reaponse.trade_status
            Return s
        End Function

        Public Shared Function getBackString(ByVal r As AliPayReturn) As String
            Return Said(r, "SUCCESS")
        End Function

        Public Shared Function getCancleString(ByVal r As AliPayReturn) As String
            Return Said(r, "SUCCESS")
        End Function

        Public Shared Sub showMessage(ByVal sText As String, ByVal nIcon As frm_Message.Message_Icon, ByVal sTitle As String,
                                      Optional ByVal nAlign As ContentAlignment = ContentAlignment.MiddleCenter)
            Call New frm_Message().ShowNote(sText, sTitle, nAlign)
        End Sub

        Private Shared Function Said(ByVal r As AliPayReturn, ByVal sOk As String) As String
            If r.Reaponse.result_code = sOk Then Return "OK"
            Return r.Reaponse.detail_error_des & "(" & r.Reaponse.detail_error_code & ")"
        End Function

        Private Shared Function Answer(ByVal sErr As String(), ByVal o As PayOrder, ByVal sOk As String, ByRef sTrade_no As String, ByRef sBuyer_id As String) As AliPayReturn
            Dim r As New AliPayReturn
            With r.Reaponse
                .result_code = If(sErr Is Nothing, sOk, If(sOk = "SUCCESS", "FAIL", "ORDER_FAIL"))
                If sErr IsNot Nothing Then
                    .detail_error_code = sErr(1)
                    .detail_error_des = sErr(2)
                End If
                If o IsNot Nothing Then
                    .out_trade_no = o.Od
                    .trade_no = o.Td
                    .buyer_user_id = o.Buyer
                    .trade_status = If(o.Closed, "TRADE_CLOSED", "TRADE_SUCCESS")
                    sTrade_no = o.Td
                    sBuyer_id = o.Buyer
                End If
            End With
            Return r
        End Function
    End Class

    Public Class frm_Message
        Inherits frm_Note
        Public Enum Message_Icon
            i0_NONE = 0
            i6_OK = 6
        End Enum
    End Class

End Namespace
