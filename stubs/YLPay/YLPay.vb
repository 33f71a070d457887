' Stands in for the UnionPay (YL) scan-code payment SDK (namespace YLPay): pay, refund and query against its own ledger file.
Imports PayStandIn

Namespace YLPay

    ''' <summary>The request fields of one kind of call (pay, refund or query).</summary>
    Public Class YL_Pay_Para
        Public terminalCode As String = ""
        Public merchantCode As String = ""
        Public storeId As String = ""
        Public operatorId As String = ""
        Public payCode As String = ""
        Public transactionAmount As Integer = 0
        Public originalOrderId As String = ""
    End Class

    Public Class YL_Pay_Goods
        Public goodsId As String = ""
        Public goodsName As String = ""
        Public price As Double = 0
        Public quantity As Double = 0
    End Class

    ''' <summary>The gateway's answer; errCode "00" is success.</summary>
    Public Class YL_Return
        Public errCode As String = ""
        Public errInfo As String = ""
        Public orderId As String = ""
        Public merchantOrderId As String = ""
        Public amount As String = "0"
        Public originalTransactionTime As String = ""

        Friend Sub New(ByVal sCode As String, ByVal sInfo As String, ByVal o As PayOrder)
            errCode = sCode
            errInfo = sInfo
            If o Is Nothing Then Return
            orderId = o.Td
            merchantOrderId = o.Od
            amount = o.Fen.ToString
            originalTransactionTime = o.Stamp
        End Sub

        Public Function is_Success(ByVal sMode As String) As Boolean
            Return errCode = "00"
        End Function

        Public Function Show_Info() As String
            Return "[" & errCode & "]" & errInfo
        End Function

        Public ReadOnly Property err_msg As String
            Get
                Return If(errCode = "00", "", Show_Info())
            End Get
        End Property
    End Class

    Public Class YL_Pay
        Public AppId As String = ""
        Public AppKey As String = ""
        Public Pay_Para As New YL_Pay_Para
        Public Refund_Para As New YL_Pay_Para
        Public Seek_Para As New YL_Pay_Para
        Public Seek_Err_Return As YL_Return
        Private sLastOd As String = ""
        Private ReadOnly oLedger As New PayLedger("YLPay")

        ''' <summary>The order number of the last order taken on this till, "" if none.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Return oLedger.Last.Td
            End Get
        End Property

        Public Function Pay(ByVal goods As List(Of YL_Pay_Goods)) As YL_Return
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Pay(Nothing, Pay_Para.payCode, PayLedger.sScanCode, Pay_Para.transactionAmount / 100D, "YL", "", o)
            sLastOd = If(o Is Nothing, "", o.Td)
            If sErr IsNot Nothing Then Return New YL_Return(PayLedger.CodeOf(sErr, "01", "02", "03"), sErr(2), Nothing)
            Return New YL_Return("00", "支付成功", o)
        End Function

        Public Function Refund() As YL_Return
            Dim o As PayOrder = Nothing
            Dim sErr = oLedger.Refund(Refund_Para.originalOrderId, Refund_Para.transactionAmount / 100D, o)
            Return New YL_Return(If(sErr Is Nothing, "00", "04"), If(sErr Is Nothing, "退款成功", sErr(2)), o)
        End Function

        ''' <summary>Queries an order by its number; sKind names which number it is.</summary>
        Public Function Seek(ByVal sKind As String, ByVal sOd As String) As YL_Return
            Dim o As PayOrder = Nothing
            If oLedger.Seek(sOd, o) IsNot Nothing Then Return New YL_Return("05", "订单不存在", Nothing)
            If o.Closed Then Return New YL_Return("06", "订单已撤销或已退款", o)
            Return New YL_Return("00", "支付成功", o)
        End Function

        ''' <summary>Queries sOd, or the order of the last Pay when sOd is ""; "OK" when it is paid.</summary>
        Public Function Seek_Pay_Err(ByVal sOd As String, ByVal bShow As Boolean) As String
            Seek_Err_Return = Seek("", If(sOd = "", sLastOd, sOd))
            Return If(Seek_Err_Return.is_Success("SEEK"), "OK", Seek_Err_Return.Show_Info())
        End Function
    End Class

    Public NotInheritable Class YL_Tools
        Public Enum E_Get_Id_Mode
            退货码
        End Enum

        Public Shared Sub showMessage(ByVal sMsg As String, ByVal eIcon As frm_YL_Message.Message_Icon, ByVal sTitle As String, ByVal eAlign As ContentAlignment)
            Call New frm_Note().ShowNote(sMsg, sTitle, eAlign)
        End Sub
    End Class

    Public NotInheritable Class frm_YL_Message
        Public Enum Message_Icon
            警告
        End Enum
    End Class

    Public Class frm_Get_Dynamic_Id
        Inherits frm_Code
        Public ShowMode As YL_Tools.E_Get_Id_Mode
        Public Sub New()
            Text = "银联支付"
            Prompt = "请扫描原订单号(退货码):"
        End Sub
    End Class
End Namespace
