' Stands in for the UnionPay face-pay terminal on a serial port (namespace YL_Face_Pay): the face, card or code read comes from its own input dialog; orders go to its ledger file.
Imports PayStandIn

Namespace YL_Face_Pay

    ''' <summary>The serial reader of the terminal; the stand-in opens no port.</summary>
    Public Class RS232_Tools
    End Class

    Public Class YL_Face_AppData
        Public RspCd As String = ""
        Public RspDesc As String = ""
        Public AcqNo As String = ""
        Public AcqNm As String = ""
        Public PayVchrCd As String = ""
        Public CardHolder As String = ""
        Public CardEnd As String = ""
        Public RealAccNo As String = ""
        Public OrderId As String = ""
        Public QueryId As String = ""
    End Class

    Public Class YL_Face_Param
        Public code As String = ""
        Public unionpayAppData As New YL_Face_AppData
    End Class

    ''' <summary>The terminal's answer: param.code "0" and RspCd "00" is success.</summary>
    Public Class YL_Face_Pay_Return_Class
        Public param As New YL_Face_Param

        Friend Sub New(ByVal sCode As String, ByVal sRspCd As String, ByVal sDesc As String, ByVal o As PayOrder)
            param.code = sCode
            With param.unionpayAppData
                .RspCd = sRspCd
                .RspDesc = sDesc
                If o Is Nothing Then Return
                .PayVchrCd = o.Od
                .OrderId = o.Td
                .QueryId = o.Stamp & o.Od
                .RealAccNo = PayLedger.Mask(o.Code)
                .CardEnd = Right(o.Code, 4)
            End With
        End Sub
    End Class

    Public Class YL_Face_Pay
        Private ReadOnly oLedger As New PayLedger("YL_Face_Pay")

        Public Function Pay(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Take("请刷脸(人脸识别号):", nJe, "^[\p{L}\p{Nd}]{6,32}$", False)
        End Function

        Public Function Pay_Card(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Take("请刷卡(卡号):", nJe, PayLedger.sCardNo, False)
        End Function

        Public Function Pay_Sacn_Barcode(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Take("请扫描付款码:", nJe, PayLedger.sScanCode, True)
        End Function

        Public Function Refund(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sOrder_Id As String, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Dim o As PayOrder = Nothing
            If oLedger.Seek(sOrder_Id, o) IsNot Nothing Then
                sOrder_Id = frm_Code.Ask("银联终端", "请输入原交易凭证号或订单号:", nJe:=nJe)
                If sOrder_Id = "" Then Return New YL_Face_Pay_Return_Class("-1", "", "用户取消", Nothing)
            End If
            Dim sErr = oLedger.Refund(sOrder_Id, Math.Abs(nJe), o)
            If sErr IsNot Nothing Then Return New YL_Face_Pay_Return_Class("0", If(o Is Nothing, "25", "64"), sErr(2), o)
            Return New YL_Face_Pay_Return_Class("0", "00", "退货成功", o)
        End Function

        Public Function Refund_Card(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sOrder_Id As String, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Refund(sCom, nBaudRate, sOrder_Id, sSc, nJe, nTimeOut)
        End Function

        Public Function Refund_Barcode(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sOrder_Id As String, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Refund(sCom, nBaudRate, sOrder_Id, sSc, nJe, nTimeOut)
        End Function

        Public Sub Close_scan(ByVal oCom As IO.Ports.SerialPort, ByVal oRead As RS232_Tools)
            If oCom IsNot Nothing AndAlso oCom.IsOpen Then oCom.Close()
        End Sub

        ''' <summary>Reads from the terminal's dialog and books the payment when the read is good.</summary>
        Private Function Take(ByVal sPrompt As String, ByVal nJe As Decimal, ByVal sPattern As String, ByVal bOnce As Boolean) As YL_Face_Pay_Return_Class
            If nJe <= 0 Then Return New YL_Face_Pay_Return_Class("0", "13", "金额无效", Nothing)
            Dim sRead As String = frm_Code.Ask("银联终端", sPrompt, nJe:=nJe)
            If sRead = "" Then Return New YL_Face_Pay_Return_Class("-1", "", "用户取消", Nothing)
            Dim o As PayOrder = Nothing
            If oLedger.Pay(Nothing, sRead, sPattern, nJe, "UP", "", o, bOnce) IsNot Nothing Then Return New YL_Face_Pay_Return_Class("0", "14", "无效的卡号或付款码", Nothing)
            Return New YL_Face_Pay_Return_Class("0", "00", "交易成功", o)
        End Function
    End Class
End Namespace
