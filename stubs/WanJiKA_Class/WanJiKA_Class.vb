' Stands in for the WanJiKA card payment service client (namespace WanJiKA_Class): pay and refund against its own ledger file.
Imports PayStandIn

Namespace WanJiKA_Class

    Public Class WanJiKA_Config
        Public app_id As String = ""
        Public app_key As String = ""
        Public mch_id As String = ""
        Public sub_mch_id As String = ""
        Public Sc As String = ""
        Public Skj As String = ""
        Public sky As String = ""
        Public Abz As String = ""
        Public device_no As String = ""
        Public payCode As String = ""
        Public order_no As String = ""
        Public lsh As String = ""
        Public je As Decimal = 0
    End Class

    Public Class WanJiKA_Return_Val
        Public Paymentno As String = ""
        Public ConsumerId As String = ""
        Public Consumername As String = ""
    End Class

    ''' <summary>The service's answer; code "0" is success.</summary>
    Public Class WanJiKA_Return
        Public code As String = ""
        Public msg As String = ""
        Public Val As New WanJiKA_Return_Val
    End Class

    Public Class WanJiKa_Pay
        Public Config As New WanJiKA_Config
        Public pay_Return As WanJiKA_Return
        Private ReadOnly oLedger As New PayLedger("WanJiKA_Class")

        ''' <summary>Charges Config.je to the card code Config.payCode; "OK" or the reason.</summary>
        Public Function Pay() As String
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Pay(Nothing, Config.payCode, PayLedger.sScanCode, Config.je, Config.Abz & Config.Sc, "", o)
            Return If(sErr Is Nothing, Answer("0", "OK", o), Answer(PayLedger.CodeOf(sErr, "1", "2", "3"), sErr(2), Nothing))
        End Function

        ''' <summary>Refunds Config.je of the order Config.order_no; "OK" or the reason.</summary>
        Public Function refund_Pay() As String
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Refund(Config.order_no, Config.je, o)
            Return If(sErr Is Nothing, Answer("0", "OK", o), Answer("4", sErr(2), o))
        End Function

        Private Function Answer(ByVal sCode As String, ByVal sMsg As String, ByVal o As PayOrder) As String
            pay_Return = New WanJiKA_Return With {.code = sCode, .msg = sMsg}
            If o IsNot Nothing Then
                pay_Return.Val.Paymentno = o.Td
                pay_Return.Val.ConsumerId = PayLedger.Mask(o.Code)
            End If
            Return If(sCode = "0", "OK", "万集卡:" & sMsg)
        End Function
    End Class
End Namespace
