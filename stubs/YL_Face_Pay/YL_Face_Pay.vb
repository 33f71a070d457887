' Stands in for the UnionPay face-pay terminal on a serial port (namespace YL_Face_Pay): the face, card or code read comes from its own input dialog; orders go to its ledger file.
Imports StubLedger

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

        Friend Sub New(ByVal sCode As String, ByVal sRspCd As String, ByVal sDesc As String, ByVal o As LedgerOrder)
            param.code = sCode
            With param.unionpayAppData
                .RspCd = sRspCd
                .RspDesc = sDesc
                If o Is Nothing Then Return
                .PayVchrCd = o.OutNo
                .OrderId = o.Id
                .QueryId = o.Time & o.OutNo
                .RealAccNo = Ledger.Mask(o.Code)
                .CardEnd = Right(o.Code, 4)
            End With
        End Sub
    End Class

    Public Class YL_Face_Pay
        Private ReadOnly oLedger As New Ledger("YL_Face_Pay")

        Public Function Pay(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Take("请刷脸(人脸识别号):", nJe, Function(s) s.Length >= 6 And s.Length <= 32 And s.All(Function(c) Char.IsLetterOrDigit(c)))
        End Function

        Public Function Pay_Card(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Take("请刷卡(卡号):", nJe, AddressOf Ledger.IsCard)
        End Function

        Public Function Pay_Sacn_Barcode(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Return Take("请扫描付款码:", nJe, Function(s) Ledger.IsCode(s) AndAlso Not oLedger.CodeUsed(s))
        End Function

        Public Function Refund(ByVal sCom As String, ByVal nBaudRate As Integer, ByVal sOrder_Id As String, ByVal sSc As String, ByVal nJe As Decimal, ByVal nTimeOut As Integer) As YL_Face_Pay_Return_Class
            Dim o = oLedger.Find(sOrder_Id)
            If o Is Nothing Then
                Dim sId As String = InputForm.Ask("银联终端", "请输入原交易凭证号或订单号:", nJe)
                If sId = "" Then Return New YL_Face_Pay_Return_Class("-1", "", "用户取消", Nothing)
                o = oLedger.Find(sId)
            End If
            Dim sErr As String = oLedger.Refund(o, CLng(Math.Abs(nJe) * 100))
            If sErr <> "" Then Return New YL_Face_Pay_Return_Class("0", If(o Is Nothing, "25", "64"), sErr, o)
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
        Private Function Take(ByVal sPrompt As String, ByVal nJe As Decimal, ByVal fGood As Func(Of String, Boolean)) As YL_Face_Pay_Return_Class
            If nJe <= 0 Then Return New YL_Face_Pay_Return_Class("0", "13", "金额无效", Nothing)
            Dim sRead As String = InputForm.Ask("银联终端", sPrompt, nJe)
            If sRead = "" Then Return New YL_Face_Pay_Return_Class("-1", "", "用户取消", Nothing)
            If Not fGood(sRead) Then Return New YL_Face_Pay_Return_Class("0", "14", "无效的卡号或付款码", Nothing)
            Dim o = oLedger.Add("UP", (oLedger.Orders.Count + 1).ToString("000000"), sRead, CLng(nJe * 100))
            Return New YL_Face_Pay_Return_Class("0", "00", "交易成功", o)
        End Function
    End Class
End Namespace
