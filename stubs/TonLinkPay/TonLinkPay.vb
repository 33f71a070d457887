' Stands in for the TonLink scan-code payment SDK (namespace TonLinkPay): pay, refund and query against its own ledger file.
Imports PayStandIn

Namespace TonLinkPay

    Public Class TonLink_Goods_Item
        Public goods_id As String = ""
        Public goods_name As String = ""
        Public price As Double = 0
        Public quantity As Double = 0
    End Class

    Public Class TonLink_Goods
        Public cost_price As Integer = 0
        Public goods_detail As New List(Of TonLink_Goods_Item)
    End Class

    ''' <summary>The gateway's answer; retcode "SUCCESS" with trxstatus "0000" is success.</summary>
    Public Class TonLink_Return
        Public retcode As String = ""
        Public retmsg As String = ""
        Public trxstatus As String = ""
        Public errmsg As String = ""
        Public trxid As String = ""
        Public reqsn As String = ""
        Public acct As String = ""
        Public chnltrxid As String = ""
        Public fintime As String = ""
        Public trxamt As String = "0"

        Friend Sub New(ByVal sStatus As String, ByVal sErr As String, ByVal o As PayOrder)
            retcode = "SUCCESS"
            trxstatus = sStatus
            errmsg = sErr
            If o Is Nothing Then Return
            trxid = o.Td
            reqsn = o.Od
            acct = PayLedger.Mask(o.Code)
            chnltrxid = o.Stamp & o.Td
            fintime = o.Stamp
            trxamt = o.Fen.ToString
        End Sub
    End Class

    Public Class TonLink_Pay
        Public appid As String = ""
        Public cusid As String = ""
        Public key As String = ""
        Public subbranch As String = ""
        Public authcode As String = ""
        Public trxamt As String = ""
        Private sLastReqsn As String = ""
        Private ReadOnly oLedger As New PayLedger("TonLinkPay")

        ''' <summary>The trxid of the last order taken on this till, "" if none.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Return oLedger.Last.Td
            End Get
        End Property

        ''' <summary>Charges trxamt cents to authcode under a new request number.</summary>
        Public Function Pay(ByVal oGoods As TonLink_Goods, ByVal bShow As Boolean) As TonLink_Return
            sLastReqsn = cusid & Format(Date.Now, "yyyyMMddHHmmssfff")
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Pay(sLastReqsn, authcode, PayLedger.sScanCode, CLng(Val(trxamt)) / 100D, "TL", "", o)
            Return New TonLink_Return(If(sErr Is Nothing, "0000", PayLedger.CodeOf(sErr, "3045", "3045", "3999")), PayLedger.Msg(sErr), o)
        End Function

        ''' <summary>Refunds trxamt cents of the order sOd (its trxid or request number).</summary>
        Public Function refund(ByVal sOd As String, ByVal oOld As Object, ByVal bShow As Boolean) As TonLink_Return
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Refund(sOd, CLng(Val(trxamt)) / 100D, o)
            Return New TonLink_Return(If(sErr Is Nothing, "0000", "3999"), PayLedger.Msg(sErr), o)
        End Function

        Public Function seek(ByVal sOd As String, ByVal bShow As Boolean) As TonLink_Return
            Dim o As PayOrder = Nothing
            If oLedger.Seek(sOd, o) IsNot Nothing Then Return New TonLink_Return("3888", "订单不存在", Nothing)
            If o.Closed Then Return New TonLink_Return("3999", "订单已撤销或已退款", o)
            Return New TonLink_Return("0000", "", o)
        End Function

        ''' <summary>Queries sOd, or the request of the last Pay when sOd is ""; "OK" when it is paid.</summary>
        Public Function Seek_Pay_Err(ByVal sOd As String, ByVal bShow As Boolean) As String
            Return TonLink_Tools.get_Return_Pay_Over("SEEK", seek(If(sOd = "", sLastReqsn, sOd), bShow))
        End Function
    End Class

    Public NotInheritable Class TonLink_Tools
        Public Enum E_Get_Id_Mode
            退货
        End Enum

        ''' <summary>"OK" for a successful answer, else the reason.</summary>
        Public Shared Function get_Return_Pay_Over(ByVal sMode As String, ByVal oReturn As TonLink_Return) As String
            If oReturn Is Nothing Then Return "通联支付:没有返回"
            If oReturn.retcode = "SUCCESS" And oReturn.trxstatus = "0000" Then Return "OK"
            Return "通联支付:" & oReturn.retmsg & oReturn.errmsg & "(" & oReturn.trxstatus & ")"
        End Function

        Public Shared Sub showMessage(ByVal sMsg As String, ByVal eIcon As frm_TL_Message.Message_Icon, ByVal sTitle As String, ByVal eAlign As ContentAlignment)
            Call New frm_Note().ShowNote(sMsg, sTitle, eAlign)
        End Sub
    End Class

    Public NotInheritable Class frm_TL_Message
        Public Enum Message_Icon
            [Error]
            错误
        End Enum
    End Class

    Public Class frm_Get_Dynamic_Id
        Inherits frm_Code
        Public ShowMode As TonLink_Tools.E_Get_Id_Mode
        Public Sub New()
            Text = "通联支付"
            Prompt = "请扫描原订单号(退货码):"
        End Sub
    End Class
End Namespace
