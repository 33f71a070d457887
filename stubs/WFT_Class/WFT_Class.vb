' Stands in for the WFT (SwiftPass) scan-code payment SDK (namespace WFT_Class): pay, refund and query against its own ledger file.
Imports PayStandIn

Namespace WFT_Class

    Public Class WFT_Goods_detail_Info_Class
        Public goods_id As String = ""
        Public goods_name As String = ""
        Public price As Integer = 0
        Public quantity As Integer = 0
    End Class

    ''' <summary>The gateway's answer; status "0" with result_code "0" is success.</summary>
    Public Class WFT_Pay_Return
        Public code As String = ""
        Public status As String = ""
        Public result_code As String = ""
        Public err_code As String = ""
        Public err_msg As String = ""
        Public is_Seek As Boolean = False
        Public transaction_id As String = ""
        Public out_transaction_id As String = ""
        Public out_trade_no As String = ""
        Public openid As String = ""
        Public time_end As String = ""
        Public total_fee As String = "0"

        Public Sub New()
        End Sub

        Friend Sub New(ByVal sErrCode As String, ByVal sErr As String, ByVal o As PayOrder, ByVal bSeek As Boolean)
            status = "0"
            result_code = If(sErrCode = "", "0", "1")
            err_code = sErrCode
            err_msg = sErr
            is_Seek = bSeek
            If o Is Nothing Then Return
            transaction_id = o.Td
            out_transaction_id = o.Stamp & o.Td
            out_trade_no = o.Od
            openid = PayLedger.Mask(o.Code)
            time_end = o.Stamp
            total_fee = o.Fen.ToString
        End Sub
    End Class

    Public Class WFT_Refund_Return
        Public status As String = ""
        Public result_code As String = ""
        Public err_code As String = ""
        Public err_msg As String = ""
        Public out_refund_no As String = ""
        Public refund_fee As String = "0"
    End Class

    Public Class WFT_Pay_Class
        Public groupno As String = ""
        Public mch_id As String = ""
        Public mchPrivateKey As String = ""
        Public out_trade_no As String = ""
        Public body As String = ""
        Public attach As String = ""
        Public mch_create_ip As String = ""
        Public time_start As String = ""
        Public time_expire As String = ""
        Public nonce_str As String = ""
        Public auth_code As String = ""
        Public total_fee As String = ""
        Public goods_detail As String = ""
        Public p_Seek_Return As WFT_Pay_Return
        Private ReadOnly oLedger As New PayLedger("WFT_Class")

        ''' <summary>The transaction_id of the last order taken on this till, "" if none.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Return oLedger.Last.Td
            End Get
        End Property

        ''' <summary>Charges total_fee cents to auth_code under out_trade_no.</summary>
        Public Function WFT_Pay() As WFT_Pay_Return
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Pay(out_trade_no, auth_code, PayLedger.sScanCode, CLng(Val(total_fee)) / 100D, "WFT", "", o)
            Return New WFT_Pay_Return(If(sErr Is Nothing, "", PayLedger.CodeOf(sErr, "AUTH_CODE_INVALID", "AUTH_CODE_USED", "TOTAL_FEE_INVALID", "OUT_TRADE_NO_USED")), PayLedger.Msg(sErr), o, False)
        End Function

        ''' <summary>Queries out_trade_no (or sOd when given) into p_Seek_Return; "OK" when it is paid.</summary>
        Public Function Seek_Pay_Err(ByVal sMode As String, ByVal sOd As String) As String
            Dim o As PayOrder = Nothing
            If oLedger.Seek(If(sOd = "", out_trade_no, sOd), o) IsNot Nothing Then
                p_Seek_Return = New WFT_Pay_Return("ORDERNOTEXIST", "订单不存在", Nothing, True)
            ElseIf o.Closed Then
                p_Seek_Return = New WFT_Pay_Return("ORDERCLOSED", "订单已关闭", o, True)
            Else
                p_Seek_Return = New WFT_Pay_Return("", "", o, True)
            End If
            Return WFT_Tools.get_Return_Pay_Over("SEEK", p_Seek_Return)
        End Function
    End Class

    Public Class WFT_Refund_Class
        Public groupno As String = ""
        Public mch_id As String = ""
        Public mchPrivateKey As String = ""
        Public transaction_id As String = ""
        Public out_refund_no As String = ""
        Public total_fee As Integer = 0
        Public refund_fee As Integer = 0
        Public nonce_str As String = ""
        Public op_user_id As String = ""
        Private ReadOnly oLedger As New PayLedger("WFT_Class")

        ''' <summary>Refunds refund_fee cents of the order transaction_id (its own or the merchant's number).</summary>
        Public Function Refund() As WFT_Refund_Return
            Dim sErr = oLedger.Refund(transaction_id, refund_fee / 100D, Nothing)
            Return New WFT_Refund_Return With {.status = "0", .result_code = If(sErr Is Nothing, "0", "1"), .err_code = If(sErr Is Nothing, "", "REFUND_FAIL"),
                                               .err_msg = PayLedger.Msg(sErr), .out_refund_no = out_refund_no, .refund_fee = refund_fee.ToString}
        End Function
    End Class

    Public NotInheritable Class WFT_Tools
        Public Enum E_Get_Id_Mode
            REFUND
        End Enum

        ''' <summary>"OK" for a successful pay or query answer, else the reason.</summary>
        Public Shared Function get_Return_Pay_Over(ByVal sMode As String, ByVal oReturn As WFT_Pay_Return) As String
            If oReturn Is Nothing Then Return "威富通:没有返回"
            If oReturn.status = "0" And oReturn.result_code = "0" Then Return "OK"
            Return "威富通:" & oReturn.err_msg & "(" & oReturn.err_code & ")"
        End Function

        Public Shared Function get_Return_Refund_Over(ByVal oReturn As WFT_Refund_Return) As String
            If oReturn Is Nothing Then Return "威富通:没有返回"
            If oReturn.status = "0" And oReturn.result_code = "0" Then Return "OK"
            Return "威富通:" & oReturn.err_msg & "(" & oReturn.err_code & ")"
        End Function

        ''' <summary>The goods_detail field of a pay request, as JSON.</summary>
        Public Shared Function get_WFT_Goods_Para(ByVal sReceipt As String, ByVal nCost As Integer, ByVal oGoods As List(Of WFT_Goods_detail_Info_Class)) As String
            Return Newtonsoft.Json.JsonConvert.SerializeObject(New With {.cost_price = nCost, .receipt_id = sReceipt, .goods_detail = oGoods})
        End Function
    End Class

    Public Class frm_Get_Dynamic_Id
        Inherits frm_Code
        Public ShowMode As WFT_Tools.E_Get_Id_Mode
        Public Sub New()
            Text = "威富通"
            Prompt = "请扫描原订单号(退货码):"
        End Sub
    End Class
End Namespace
