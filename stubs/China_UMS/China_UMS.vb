' Stands in for the China UMS bank-card terminal SDK (namespace China_UMS): the card read comes from its own input dialog; sales, cancels and refunds go to its ledger file.
Imports PayStandIn

Namespace China_UMS

    ''' <summary>The terminal's answer; Return_Code "00" is success.</summary>
    Public Class China_UMS_Response_Para
        Public Return_Code As String = ""
        Public err_msg As String = ""
        Public Pz_Id As String = ""     'voucher number
        Public Pay_Ot As String = ""    'reference number
        Public Card_Id As String = ""
        Public Pay_date As String = ""
        Public pay_type As String = ""

        Friend Sub New(ByVal sCode As String, ByVal sMsg As String, ByVal sType As String, ByVal o As PayOrder)
            Return_Code = sCode
            err_msg = sMsg
            pay_type = sType
            If o Is Nothing Then Return
            Pz_Id = o.Od
            Pay_Ot = o.Td
            Card_Id = PayLedger.Mask(o.Code)
            Pay_date = o.Stamp
        End Sub
    End Class

    Public Class China_UMS_Pay
        Public oUMS_result As China_UMS_Response_Para
        Private ReadOnly oLedger As New PayLedger("China_UMS")

        ''' <summary>A sale of sJe cents on the card read from the terminal's dialog.</summary>
        Public Sub Pay(ByVal sJqh As String, ByVal sSky As String, ByVal sJe As String)
            Dim nJe As Long = CLng(Val(sJe))
            If nJe <= 0 Then oUMS_result = New China_UMS_Response_Para("13", "金额无效", "消费", Nothing) : Return
            Dim sCard As String = frm_Code.Ask("银联商务终端", "请刷卡(卡号):", nJe:=nJe / 100D)
            If sCard = "" Then oUMS_result = New China_UMS_Response_Para("98", "交易取消", "消费", Nothing) : Return
            Dim o As PayOrder = Nothing
            Dim bErr = oLedger.Pay(Nothing, sCard, PayLedger.sCardNo, nJe / 100D, Format(Date.Now, "yyMMdd"), "", o, False) IsNot Nothing
            oUMS_result = New China_UMS_Response_Para(If(bErr, "14", "00"), If(bErr, "无效卡号", ""), "消费", o)
        End Sub

        ''' <summary>Cancels a whole sale of sJe cents; sPz is its voucher number, asked for when "".</summary>
        Public Sub Cancel_Pay(ByVal sJqh As String, ByVal sSky As String, ByVal sJe As String, ByVal sPz As String)
            Dim o = Original(sPz, CLng(Val(sJe)), "撤销")
            If o Is Nothing Then Return
            Dim sErr = If(o.Fen = CLng(Val(sJe)), oLedger.Revoke(o.Od, o), {"", "", "撤销金额与原交易不符"})
            oUMS_result = New China_UMS_Response_Para(If(sErr Is Nothing, "00", "12"), PayLedger.Msg(sErr), "撤销", o)
        End Sub

        ''' <summary>Refunds sJe cents of a sale; sRef is its reference or voucher number, asked for when "".</summary>
        Public Sub refund_Pay(ByVal sJqh As String, ByVal sSky As String, ByVal sJe As String, ByVal sRef As String, ByVal sDate As String)
            Dim o = Original(sRef, CLng(Val(sJe)), "退货")
            If o Is Nothing Then Return
            Dim sErr = oLedger.Refund(o.Od, CLng(Val(sJe)) / 100D, o)
            oUMS_result = New China_UMS_Response_Para(If(sErr Is Nothing, "00", "61"), PayLedger.Msg(sErr), "退货", o)
        End Sub

        Private Function Original(ByVal sId As String, ByVal nJe As Long, ByVal sType As String) As PayOrder
            If sId = "" Then sId = frm_Code.Ask("银联商务终端", sType & ": 请输入原交易凭证号或参考号:", nJe:=nJe / 100D)
            Dim o As PayOrder = Nothing
            If oLedger.Seek(sId, o) IsNot Nothing Then oUMS_result = New China_UMS_Response_Para("25", "原交易不存在", sType, Nothing)
            Return o
        End Function
    End Class

    ''' <summary>Asks whether a negative amount cancels ("C") or refunds ("T") a card sale.</summary>
    Public Class frm_Select_C_T
        Inherits Form
        Public Je As Decimal
        Public sPayType As String = ""

        Public Sub New()
            Text = "银联商务"
            ClientSize = New Size(260, 70)
            StartPosition = FormStartPosition.CenterScreen
            FormBorderStyle = FormBorderStyle.FixedDialog
            For Each s In {"C:撤销", "T:退货", ":取消"}
                Dim b As New Button With {.Text = s.Substring(s.IndexOf(":") + 1), .Tag = s.Substring(0, s.IndexOf(":")), .Dock = DockStyle.Left}
                AddHandler b.Click, Sub(o, e)
                                        sPayType = CStr(CType(o, Button).Tag)
                                        Close()
                                    End Sub
                Controls.Add(b)
            Next
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            Text = "银联商务 金额: " & Format(Je, "0.00")
            MyBase.OnShown(e)
        End Sub
    End Class
End Namespace
