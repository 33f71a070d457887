' Stands in for the MiYa aggregated payment SDK (namespace MiYa_Pay): PayTrans takes a request string and pays, refunds or queries against its own ledger file.
Imports System.Text
Imports PayStandIn

Namespace MiYa_Pay

    ''' <summary>One request; Pay_String is what PayTrans is given.</summary>
    Public Class MiYa_strIn_Para
        Public Enum E_OP_Mode
            PAY
            REFUND
            SEEK
        End Enum

        Public op_Mode As E_OP_Mode
        Public order_Id As String = ""
        Public pos_Order_ID As String = ""
        Public th_Order_Id As String = ""
        Public pay_Code As String = ""
        Public pay_Je As String = ""
        Public Sc As String = ""
        Public Sky As String = ""
        Public Jqh As String = ""
        Public no_Onlyid_Bz As String = ""
        Public backup_Str As String = ""
        Public if_send_goodsInfo As String = ""

        Public Function Make_Order_id() As String
            Return Sc & "-" & Jqh & "-" & Format(Date.Now, "yyyyMMddHHmmssfff")
        End Function

        Public Function Make_Th_Order_id() As String
            Return "TH-" & Format(Date.Now, "yyyyMMddHHmmssfff")
        End Function

        ''' <summary>The request fields joined by "|" (amounts in cents).</summary>
        Public ReadOnly Property Pay_String As String
            Get
                Return String.Join("|", {op_Mode.ToString, order_Id, pos_Order_ID, th_Order_Id, pay_Code, pay_Je, Sc, Sky, Jqh})
            End Get
        End Property

        ''' <summary>Writes the goods lines of the request beside the ledger.</summary>
        Public Sub make_Goods_File(ByVal sGoods As String)
            IO.File.WriteAllText(PayLedger.InDir("MiYa_goods.txt"), sGoods)
        End Sub
    End Class

    ''' <summary>An answer, read from Result_Str by Make_Property; return_Code "000000" is success.</summary>
    Public Class MiYa_strOut_Para
        Public Result_Str As String = ""
        Public return_Code As String = ""
        Public return_Msg As String = ""
        Public order_State As String = ""
        Public order_id As String = ""
        Public order_pos_id As String = ""
        Public pay_code As String = ""
        Public pay_Mode_Key As String = ""
        Public pay_Mode_ms As String = ""
        Public trans_id As String = ""
        Public user_Id As String = ""
        Public Show_Str As String = ""
        Public err_msg As String = ""

        Public Sub Make_Property()
            Dim a() As String = (Result_Str & "||||||").Split("|"c)
            return_Code = a(0) : order_State = a(1) : return_Msg = a(2)
            pay_Mode_Key = a(3) : pay_Mode_ms = a(4) : trans_id = a(5) : user_Id = a(6)
            Show_Str = "[" & return_Code & "]" & order_State & " " & return_Msg
            err_msg = If(return_Code = "000000", "", Show_Str)
        End Sub
    End Class

    Public NotInheritable Class MiYa_Tools
        Public Enum E_Get_Id_Mode
            Refund
        End Enum

        ''' <summary>
        ''' Runs the request sIn (a Pay_String) and writes the answer into sOut as
        ''' code|state|message|pay mode|pay mode name|transaction id|payer; returns its length.
        ''' </summary>
        Public Shared Function PayTrans(ByVal sIn As String, ByVal sOut As StringBuilder) As Integer
            Dim a() As String = sIn.Split("|"c)
            Dim oLedger As New PayLedger("MiYa_Pay")
            Dim o As PayOrder = Nothing
            Dim nJe As Decimal = CLng(Val(a(5))) / 100D
            Dim sRet As String
            Select Case a(0)
                Case "PAY"
                    Dim sErr = oLedger.Pay(a(1), a(4), PayLedger.sScanCode, nJe, "MY", "", o)
                    sRet = If(sErr Is Nothing, Answer("PAID", o), PayLedger.CodeOf(sErr, "100001", "100002", "100003", "100004") & "|FAIL|" & sErr(2))
                Case "REFUND"
                    Dim sErr = oLedger.Refund(a(1), nJe, o)
                    sRet = If(sErr Is Nothing, Answer("REFUND", o), "100005|FAIL|" & sErr(2))
                Case Else
                    If oLedger.Seek(a(1), o) IsNot Nothing Then
                        sRet = "100006|NOTPAY|订单不存在"
                    ElseIf o.Closed Then
                        sRet = "100007|CLOSED|订单已关闭"
                    Else
                        sRet = Answer("PAID", o)
                    End If
            End Select
            sOut.Clear()
            sOut.Append(sRet)
            Return sOut.Length
        End Function

        ''' <summary>A success answer for o; the pay mode follows the code's issuer prefix.</summary>
        Private Shared Function Answer(ByVal sState As String, ByVal o As PayOrder) As String
            Dim sMode As String = "MIYA|米雅支付"
            Select Case Val(Left(o.Code, 2))
                Case 10 To 15 : sMode = "WXPAY|微信支付"
                Case 25 To 30 : sMode = "ALIPAY|支付宝"
                Case 62 : sMode = "YLPAY|银联支付"
            End Select
            Return "000000|" & sState & "|成功|" & sMode & "|" & o.Td & "|" & PayLedger.Mask(o.Code)
        End Function
    End Class

    Public Class frm_Get_Dynamic_Id
        Inherits frm_Code
        Public ShowMode As MiYa_Tools.E_Get_Id_Mode
        Public pay_Mode As String = ""
        Public Sub New()
            Text = "第三方支付"
            Prompt = "请扫描原订单号(退货码):"
        End Sub
    End Class
End Namespace
