' Stands in for the TonLink scan-code payment SDK (namespace TonLinkPay): pay, refund and query against its own ledger file.
Imports StubLedger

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

        Friend Sub New(ByVal sStatus As String, ByVal sErr As String, ByVal o As LedgerOrder)
            retcode = "SUCCESS"
            trxstatus = sStatus
            errmsg = sErr
            If o Is Nothing Then Return
            trxid = o.Id
            reqsn = o.OutNo
            acct = Ledger.Mask(o.Code)
            chnltrxid = o.Time & o.Id
            fintime = o.Time
            trxamt = o.Amt.ToString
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
        Private ReadOnly oLedger As New Ledger("TonLinkPay")

        ''' <summary>The trxid of the last order taken on this till, "" if none.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Dim o = oLedger.Last
                Return If(o Is Nothing, "", o.Id)
            End Get
        End Property

        ''' <summary>Charges trxamt cents to authcode under a new request number.</summary>
        Public Function Pay(ByVal oGoods As TonLink_Goods, ByVal bShow As Boolean) As TonLink_Return
            Dim nAmt As Long = CLng(Val(trxamt))
            sLastReqsn = cusid & Format(Date.Now, "yyyyMMddHHmmssfff")
            If Not Ledger.IsCode(authcode) Then Return New TonLink_Return("3045", "付款码无效", Nothing)
            If oLedger.CodeUsed(authcode) Then Return New TonLink_Return("3045", "付款码已使用", Nothing)
            If nAmt <= 0 Then Return New TonLink_Return("3999", "金额无效", Nothing)
            Return New TonLink_Return("0000", "", oLedger.Add("TL", sLastReqsn, authcode, nAmt))
        End Function

        ''' <summary>Refunds trxamt cents of the order sOd (its trxid or request number).</summary>
        Public Function refund(ByVal sOd As String, ByVal oOld As Object, ByVal bShow As Boolean) As TonLink_Return
            Dim o = oLedger.Find(sOd)
            Dim sErr As String = oLedger.Refund(o, CLng(Val(trxamt)))
            Return New TonLink_Return(If(sErr = "", "0000", "3999"), sErr, o)
        End Function

        Public Function seek(ByVal sOd As String, ByVal bShow As Boolean) As TonLink_Return
            Dim o = oLedger.Find(sOd)
            If o Is Nothing Then Return New TonLink_Return("3888", "订单不存在", Nothing)
            If o.State <> "PAID" Then Return New TonLink_Return("3999", "订单已撤销", o)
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
            Ledger.ShowMsg(sMsg, sTitle)
        End Sub
    End Class

    Public NotInheritable Class frm_TL_Message
        Public Enum Message_Icon
            [Error]
            错误
        End Enum
    End Class

    Public Class frm_Get_Dynamic_Id
        Inherits InputForm
        Public ShowMode As TonLink_Tools.E_Get_Id_Mode
        Public Sub New()
            Text = "通联支付"
            Prompt = "请扫描原订单号(退货码):"
        End Sub
    End Class
End Namespace
