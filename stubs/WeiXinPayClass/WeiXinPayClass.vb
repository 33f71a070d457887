' Stand-in for the WeChat Pay gateway SDK (WeiXinPayClass): orders kept in the ledger PayStandIn.PayLedger ("weixin").
Imports PayStandIn

Namespace WeiXinPayClass

    Public Class WeiXin_Config
        Public appid As String = ""
        Public mch_id As String = ""
        Public key As String = ""
        Public sub_appId As String = ""
        Public sub_mch_id As String = ""
        Public Abz As String = ""
        Public device_info As String = ""
        Public version As String = ""
        Public Md As String = ""
        Public Skj As String = ""
    End Class

    Public Class WeiXin_OrderInfo
        Public out_trade_no As String = ""
        Public auth_code As String = ""
        Public body As String = ""
        Public detail As String = ""
        Public goods_tag As String = ""
        Public spbill_create_ip As String = ""
        ''' <summary>In fen.</summary>
        Public total_fee As Integer
    End Class

    Public Class WeiXin_RefundInfo
        Public out_trade_no As String = ""
        Public out_refund_no As String = ""
        ''' <summary>In fen, as total_fee.</summary>
        Public refund_fee As Integer
        Public total_fee As Integer
    End Class

    ''' <summary>The gateway's answer: return_code/result_code SUCCESS or FAIL with err_code and err_code_des.</summary>
    Public Class WeiXin_ReturnCode_Pay
        Public return_code As String = ""
        Public result_code As String = ""
        Public err_code As String = ""
        Public err_code_des As String = ""
        Public mch_id As String = ""
        Public out_trade_no As String = ""
        Public transaction_id As String = ""
        Public openid As String = ""
        Public sub_openid As String = ""
        ''' <summary>SUCCESS, REFUND (some refunded) or REVOKED.</summary>
        Public trade_state As String = ""
        ''' <summary>yyyyMMddHHmmss.</summary>
        Public time_end As String = ""
        Public total_fee As Integer

        ''' <summary>"OK" when the order may be refunded, else the reason.</summary>
        Public ReadOnly Property is_RefundSuccess As String
            Get
                If result_code <> "SUCCESS" Then Return err_code_des & "(" & err_code & ")"
                If trade_state = "SUCCESS" OrElse trade_state = "REFUND" Then Return "OK"
                Return "订单状态[" & trade_state & "]不允许退款"
            End Get
        End Property
    End Class

    Public Class WeiXin_YH_goods_detail_Info
        Public goods_id As String = ""
        Public goods_name As String = ""
        ''' <summary>In fen.</summary>
        Public price As Integer
        Public quantity As Decimal
    End Class

    ''' <summary>One WeChat order: fill config and orderInfo (or refundInfo), then post; oReturn_Pay holds the answer.</summary>
    Public Class WeiXin_Order_Pay
        Public config As New WeiXin_Config
        Public orderInfo As New WeiXin_OrderInfo
        Public refundInfo As New WeiXin_RefundInfo
        Public oReturn_Pay As WeiXin_ReturnCode_Pay
        Private ReadOnly oLedger As New PayLedger("weixin")

        ''' <summary>Asks the cashier for an order number.</summary>
        Public ReadOnly Property Get_Od As String
            Get
                Return frm_Code.Ask("微信支付", "请扫描或输入订单号")
            End Get
        End Property

        Public Sub Make_out_trade_no(ByVal sOd As String)
            orderInfo.out_trade_no = If(sOd <> "", sOd, config.Abz & config.Md & config.Skj & Format(Date.Now, "yyyyMMddHHmmssfff"))
        End Sub

        Public Sub make_out_refund_no(ByVal sNo As String)
            refundInfo.out_refund_no = If(sNo <> "", sNo, "R" & config.Abz & config.Md & config.Skj & Format(Date.Now, "yyyyMMddHHmmssfff"))
        End Sub

        ''' <summary>Pays orderInfo.total_fee with the customer's code (18 digits, 10-15 first): "OK" or the refusal.</summary>
        Public Function PostWeiXin_Pay(ByVal sAuth_code As String) As String
            Dim o As PayOrder = Nothing
            orderInfo.auth_code = sAuth_code
            Return Answer(oLedger.Pay(orderInfo.out_trade_no, sAuth_code, "^1[0-5]\d{16}$", orderInfo.total_fee / 100D, "4200", "oWX", o), o)
        End Function

        ''' <summary>Queries the order orderInfo.out_trade_no.</summary>
        Public Function Get_WeiXinOrder_Info() As WeiXin_ReturnCode_Pay
            Dim o As PayOrder = Nothing
            Answer(oLedger.Seek(orderInfo.out_trade_no, o), o)
            Return oReturn_Pay
        End Function

        ''' <summary>Queries the order sOd (or orderInfo.out_trade_no): "OK" when it is paid, else why not.</summary>
        Public Function Seek_Pay_Err(ByVal sOd As String) As String
            If sOd <> "" Then orderInfo.out_trade_no = sOd
            Dim r = Get_WeiXinOrder_Info()
            If r.result_code <> "SUCCESS" Then Return r.err_code_des & "(" & r.err_code & ")"
            Return If(r.trade_state = "SUCCESS", "OK", "订单状态:" & r.trade_state)
        End Function

        ''' <summary>Refunds refundInfo.refund_fee of the order refundInfo.out_trade_no.</summary>
        Public Function PostWeiXin_refund(ByVal bUse_Cert As Boolean, ByVal bShow As Boolean) As String
            Dim o As PayOrder = Nothing
            Return Answer(oLedger.Refund(refundInfo.out_trade_no, refundInfo.refund_fee / 100D, o), o)
        End Function

        ''' <summary>Reverses (revokes) the order orderInfo.out_trade_no.</summary>
        Public Function PostWeiXin_Reverse() As String
            Dim o As PayOrder = Nothing
            Return Answer(oLedger.Revoke(orderInfo.out_trade_no, o), o)
        End Function

        ''' <summary>Puts the ledger's answer into oReturn_Pay; "OK", or err_code_des(err_code).</summary>
        Private Function Answer(ByVal sErr As String(), ByVal o As PayOrder) As String
            oReturn_Pay = New WeiXin_ReturnCode_Pay With {.return_code = "SUCCESS", .mch_id = config.mch_id}
            With oReturn_Pay
                If sErr IsNot Nothing Then
                    .result_code = "FAIL"
                    .err_code = sErr(0)
                    .err_code_des = sErr(2)
                    Return .err_code_des & "(" & .err_code & ")"
                End If
                .result_code = "SUCCESS"
                .out_trade_no = o.Od
                .transaction_id = o.Td
                .openid = o.Buyer
                If config.sub_appId <> "" Then .sub_openid = o.Buyer
                .total_fee = CInt(o.Fen)
                .time_end = o.Stamp
                .trade_state = If(o.Revoked, "REVOKED", If(o.Refunded > 0, "REFUND", "SUCCESS"))
            End With
            Return "OK"
        End Function
    End Class

    Public NotInheritable Class WeiXinTools
        Public Enum E_Get_Id_Mode
            退货
            Refund
            退款编号
        End Enum

        Public Shared Function getDynamic_Id(ByVal nJe As Decimal, ByVal nMode As E_Get_Id_Mode, ByVal nCancKey As Integer) As String
            Dim f As New frm_Get_Dynamic_Id With {.ShowMode = nMode, .Je = nJe, .nCancKey = nCancKey}
            f.ShowDialog()
            getDynamic_Id = f.sDynamic_Id
            f.Dispose()
        End Function

        Public Shared Sub showMessage(ByVal sText As String, ByVal nIcon As frm_Message.Message_Icon, ByVal sTitle As String,
                                      Optional ByVal nAlign As ContentAlignment = ContentAlignment.MiddleCenter)
            Call New frm_Message().ShowNote(sText, sTitle, nAlign)
        End Sub

        ''' <summary>The order's detail field: cost price in fen, receipt id and the goods list, as JSON.</summary>
        Public Shared Function get_WeiXin_Goods_Para(ByVal sReceipt_id As String, ByVal nCost_price As Integer, ByVal oGoods As List(Of WeiXin_YH_goods_detail_Info)) As String
            Return Newtonsoft.Json.JsonConvert.SerializeObject(New With {.cost_price = nCost_price, .receipt_id = sReceipt_id, .goods_detail = oGoods})
        End Function

        ''' <summary>Lower-case hex MD5 of the UTF-8 text.</summary>
        Public Shared Function getMD5(ByVal sText As String) As String
            Using oMd5 = System.Security.Cryptography.MD5.Create()
                Return String.Concat(oMd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(sText, ""))).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>POSTs sData to sUrl (form or JSON) and answers the reply's text.</summary>
        Public Shared Function PostUrlData(ByVal sUrl As String, ByVal sData As String, ByVal bJson As Boolean, ByVal nTimeOut As Integer, ByVal bKeepAlive As Boolean) As String
            Dim oReq = CType(System.Net.WebRequest.Create(sUrl), System.Net.HttpWebRequest)
            oReq.Method = "POST"
            oReq.Timeout = nTimeOut
            oReq.KeepAlive = bKeepAlive
            oReq.ContentType = If(bJson, "application/json", "application/x-www-form-urlencoded")
            Dim b = System.Text.Encoding.UTF8.GetBytes(sData)
            Using s = oReq.GetRequestStream()
                s.Write(b, 0, b.Length)
            End Using
            Using r = oReq.GetResponse(), sr As New System.IO.StreamReader(r.GetResponseStream())
                Return sr.ReadToEnd()
            End Using
        End Function
    End Class

    Public NotInheritable Class WeiXin_Tools
        ''' <summary>True when sNum lies in one of the ranges "a-b" (or single numbers) listed with commas in sRange.</summary>
        Public Shared Function CheckNumIn(ByVal sRange As String, ByVal sNum As String) As Boolean
            If Not IsNumeric(sNum) Then Return False
            For Each sPart In sRange.Split(","c)
                Dim s = sPart.Split("-"c)
                If Val(sNum) >= Val(s(0)) AndAlso Val(sNum) <= Val(s(s.Length - 1)) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class frm_Message
        Inherits frm_Note
        Public Enum Message_Icon
            NOMARL
            Info
            i_ok
            i_warn
            不存在
            Err
            叉叉
            [Error]
        End Enum
    End Class

    ''' <summary>Reads the customer's code or an order number; sDynamic_Id is "" when cancelled.</summary>
    Public Class frm_Get_Dynamic_Id
        Inherits frm_Code
        Public ShowMode As WeiXinTools.E_Get_Id_Mode

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            Text = "微信支付:" & ShowMode.ToString
            Prompt = "请扫描或输入" & If(ShowMode = WeiXinTools.E_Get_Id_Mode.退款编号, "订单编号", "原订单号(退货码)")
            MyBase.OnLoad(e)
        End Sub
    End Class

    ''' <summary>Waits for the customer: asks the gateway about WOP's order; sReturn "OK" when it is paid.</summary>
    Public Class frm_wait_Pay
        Inherits frm_Busy
        Public WOP As WeiXin_Order_Pay
        Public sReturn As String = ""

        Public Sub New()
            Text = "微信支付"
            lab_Show.Text = "正在等待顾客确认支付..."
        End Sub

        Protected Overrides Sub DoWork()
            sReturn = WOP.Seek_Pay_Err("")
        End Sub
    End Class

End Namespace
