Imports System.Data.SqlClient
Imports smartOneLight
Imports smartOneLight.Tools
Imports smartOneLight.StringHelper

Imports smartOneLight.smartlog
Imports ParaInfoClass
Imports WeiXinPayClass
Imports System.Text
Imports Seapos_WEB_Api_Class

Imports ProcInfoClass

Imports GetWcfDataSet
Imports Esc_Print
Imports seaPosTableInfo
Imports System.Collections.Generic
Imports DbFactory
Imports AliPayClass
Imports QQPayClass
Imports JsonClass
Imports IniGale
Imports WanJiKA_Class
Imports System.Xml.Serialization
Imports China_UMS
Imports Alipay_Class_V2
Imports CxCritical
Imports CMB_Pay
Imports TonLinkPay
Imports WFT_Class
Imports MiYa_Pay
Imports MicrocodeShared
Imports sqliteInterFace
Imports ZipDbClass
Partial Public Class XsSetInfo
    Implements IDisposable

    ''' <summary>
    ''' Reads one gateway setting for the current store from the parameter file, in two steps.
    ''' It first tries a store-specific key suffixed with XsUse.Sc. If that is empty, it scans
    ''' numbered list keys 1 to 300 and returns the value with the index of the first list that
    ''' contains Scno. Example: no GroupNo_SC_0012, GroupNo_LIST_1 lacks the store and
    ''' GroupNo_LIST_2 has it, so GroupNo_2 is returned. An unknown mode or no match gives "".
    ''' </summary>
    Private Function Get_WFT_Ini_Info(ByVal sGet_Mode As String) As String
        Dim nIniFile As String = ""
        Dim sReturn As String = ""
        If UCase(sGet_Mode) = "GROUPNO" Then
            nIniFile = XsUse.Para.WcfParaSetupFile
            sReturn = RIni(nIniFile, "威富通", "GroupNo_SC_" & XsUse.Sc, "")
            If sReturn <> "" Then
                Return sReturn
            End If
            Dim sListStr As String = ""
            For j As Integer = 1 To 300
                sListStr = RIni(nIniFile, "威富通", "GroupNo_LIST_" & j.ToString, "")
                ' List keys must be numbered without gaps, because the first empty list entry
                ' ends the search.
                If sListStr = "" Then Exit For
                ' The list match uses Para.Scno.Value, while the direct lookup above uses
                ' XsUse.Sc.
                If CheckStrInList(sListStr, XsUse.Para.Scno.Value, 4) = True Then
                    sReturn = RIni(nIniFile, "威富通", "GroupNo_" & j.ToString, "")
                    Return sReturn
                End If
            Next
            Return ""
        ElseIf UCase(sGet_Mode) = "MCH_ID" Then
            nIniFile = XsUse.Para.WcfParaSetupFile
            sReturn = RIni(nIniFile, "威富通", "Mch_id_Sc_" & XsUse.Sc, "")
            If sReturn <> "" Then
                Return sReturn
            End If
            Dim sListStr As String = ""
            For j As Integer = 1 To 300
                sListStr = RIni(nIniFile, "威富通", "Mch_id_Sc_LIST_" & j.ToString, "")
                If sListStr = "" Then Exit For
                If CheckStrInList(sListStr, XsUse.Para.Scno.Value, 4) = True Then
                    sReturn = RIni(nIniFile, "威富通", "Mch_id_" & j.ToString, "")
                    Return sReturn
                End If
            Next
            Return ""
        ElseIf UCase(sGet_Mode) = "MCH_ID" Then
            nIniFile = XsUse.Para.WcfParaSetupFile
            sReturn = RIni(nIniFile, "威富通", "MCH_ID_SC_" & XsUse.Sc, "")
            If sReturn <> "" Then
                Return sReturn
            End If
            Dim sListStr As String = ""
            For j As Integer = 1 To 300
                sListStr = RIni(nIniFile, "威富通", "MCH_ID_SC_LIST_" & j.ToString, "")
                If sListStr = "" Then Exit For
                If CheckStrInList(sListStr, XsUse.Para.Scno.Value, 4) = True Then
                    sReturn = RIni(nIniFile, "威富通", "MCH_ID_" & j.ToString, "")
                    Return sReturn
                End If
            Next
            Return ""
        ElseIf UCase(sGet_Mode) = "P_KEY" Then
            ' Private keys are stored AES-encrypted in the file. Both the direct value and the
            ' list value are decrypted with this fixed key before they are returned.
            Dim sKey As String = "YOUR_WFT_AES_KEY"
            nIniFile = XsUse.Para.WcfParaSetupFile
            sReturn = RIni(nIniFile, "威富通", "P_KEY_SC_" & XsUse.Sc, "")
            If sReturn <> "" Then
                sReturn = EnDe.EnDe.DeAes(sReturn, sKey)
                Return sReturn
            End If
            Dim sListStr As String = ""
            For j As Integer = 1 To 300
                sListStr = RIni(nIniFile, "威富通", "P_KEY_SC_LIST_" & j.ToString, "")
                If sListStr = "" Then Exit For
                If CheckStrInList(sListStr, XsUse.Para.Scno.Value, 4) = True Then
                    sReturn = RIni(nIniFile, "威富通", "P_KEY_" & j.ToString, "")
                    sReturn = EnDe.EnDe.DeAes(sReturn, sKey)
                    Return sReturn
                End If
            Next
            Return ""
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Refunds a scan-code payment through the gateway. The operator scans the original
    ''' transaction code in a dialog. A full refund request is built from the store's
    ''' credentials, and the result is "OK", "ERR" on an exception, or the gateway's message
    ''' text.
    ''' </summary>
    Private Function WFT_Refund(ByVal nXsJe As Decimal, ByRef oReturn As WFT_Refund_Return) As String
        Dim sOld_od As String = ""
        Dim nDynId As New WFT_Class.frm_Get_Dynamic_Id
        nDynId.ShowMode = WFT_Tools.E_Get_Id_Mode.REFUND
        ' Refunds arrive as a negative sale amount, so the dialog gets the positive value,
        ' e.g. -12.50 becomes 12.50.
        nDynId.Je = 0 - nXsJe
        nDynId.ShowDialog()
        sOld_od = nDynId.sDynamic_Id
        nDynId.Dispose()
        ' An empty code means the dialog closed without a scan, so no request is sent.
        If sOld_od = "" Then
            WeiXinTools.showMessage("没有扫描退货码!", WeiXinPayClass.frm_Message.Message_Icon.NOMARL, "系统提示", ContentAlignment.MiddleCenter)
            Return "ERR:没有扫描退货码!"
        End If

        Dim nWFT As New WFT_Class.WFT_Refund_Class


        nWFT.groupno = Get_WFT_Ini_Info("GROUPNO")
        nWFT.mch_id = Get_WFT_Ini_Info("MCH_ID")
        nWFT.mchPrivateKey = Get_WFT_Ini_Info("P_KEY")
        ' Amounts go in cents, and the total and refund fee are equal, so the whole amount is
        ' requested back. Example: -12.50 gives CInt(-1250) and then Abs gives 1250.
        nWFT.total_fee = Math.Abs(CInt(nXsJe * 100))
        nWFT.refund_fee = Math.Abs(CInt(nXsJe * 100))
        nWFT.transaction_id = sOld_od
        ' Codes longer than 30 characters get a freshly made refund number. Shorter ones reuse
        ' the scanned code with "_1" added, e.g. "ABC123" becomes "ABC123_1".
        If Len(sOld_od) > 30 Then
            nWFT.out_refund_no = make_Wft_Refund_OD()
        Else
            nWFT.out_refund_no = sOld_od & "_1"
        End If

        nWFT.nonce_str = getRndString(32, 0)
        nWFT.op_user_id = nWFT.mch_id

        RaiseEvent ShowVipForm("退款", "正在进行【威富通】退款....", "", False)
        Dim o_R As New WFT_Class.WFT_Refund_Return
        Dim sStr As String = ""
        ' oReturn is set only when the refund call and its result check both finish. On an
        ' exception the caller's object stays as it was and "ERR" is returned.
        Try
            o_R = nWFT.Refund()
            sStr = WFT_Class.WFT_Tools.get_Return_Refund_Over(o_R)
            oReturn = o_R
        Catch ex As Exception
            Write_log_Err(ex, "威富通", "", 1024000)
            Return "ERR"
        Finally
            RaiseEvent ShowVipForm("退款", "正在进行威富通退款....", "", True)
        End Try
        ' Any result other than "OK" is shown to the operator and returned unchanged as the
        ' failure text.
        If sStr = "OK" Then
            Return "OK"
        Else
            WeiXinTools.showMessage(sStr, WeiXinPayClass.frm_Message.Message_Icon.ERR, "系统提示", ContentAlignment.MiddleCenter)
            Return sStr
        End If
    End Function

    ''' <summary>
    ''' Fills the gateway credentials and order header on a payment object. Each call makes a
    ''' new out_trade_no, so calling it again starts a different order. The body is built from
    ''' the first item's long name, the item count and the store number, so XsItems must not be
    ''' empty. The order expires 20 seconds after its local start time, both formatted
    ''' yyyyMMddHHmmss.
    ''' </summary>
    Private Sub MakeWFT_Partner_Key(ByVal WFT As WFT_Pay_Class)
        Dim sNoSuccessPrint_float_mc As String = ""
        Dim sNoSuccessPrint_float_je As Decimal = 0

        sNoSuccessPrint_float_mc = RIni(XsUse.Para.WcfParaSetupFile, "威富通", "单品打通小票", "默认小票123")


        WFT.groupno = Get_WFT_Ini_Info("GROUPNO")
        WFT.mch_id = Get_WFT_Ini_Info("MCH_ID")
        WFT.mchPrivateKey = Get_WFT_Ini_Info("P_KEY")
        WFT.out_trade_no = make_Wft_OD()
        WFT.body = XsItems(0).Xs.longmc.Value + _
                   "等" + get_XsItem_3Pay_Items_Count() + "种商品:" + XsUse.Sc + "店"
        WFT.attach = XsUse.Sc
        WFT.mch_create_ip = NetTools.getLocalIp()
        WFT.time_start = Format(Date.Now, "yyyyMMddHHmmss")
        WFT.time_expire = Format(Date.Now.AddSeconds(20), "yyyyMMddHHmmss")
        WFT.nonce_str = getRndString(32, 0)

    End Sub

    ''' <summary>
    ''' Takes a scan-code payment through the gateway. It sets the credentials first, then
    ''' builds the goods list, then sets the scanned auth code, the total in cents and the goods
    ''' detail, and only then calls the gateway. It returns "OK" or failure text and hands the
    ''' response object back through o3Pay_Return.
    ''' </summary>
    Private Function WFT_Pay(ByVal sPay_Mode As String, ByVal sGmId As String, _
                             ByVal nXsJe As Decimal, ByRef sText As String, _
                             ByRef o3Pay_Return As Object) As String
        Dim WFT As New WFT_Pay_Class
        Dim ls_good As List(Of WFT_Goods_detail_Info_Class)


        Dim sNoSuccessPrint_float_mc As String = ""
        Dim sNoSuccessPrint_float_je As Decimal = 0

        Call MakeWFT_Partner_Key(WFT)
        sNoSuccessPrint_float_mc = RIni(XsUse.Para.WcfParaSetupFile, "威富通", "单品打通小票", "默认小票123")

        ls_good = get_WFT_Goods_List_V3()
        WFT.auth_code = sGmId
        ' The total goes as a string of cents, e.g. 35.80 becomes "3580".
        WFT.total_fee = CInt(nXsJe * 100).ToString
        WFT.body = XsItems(0).Xs.longmc.Value + _
                   "等" + get_XsItem_3Pay_Items_Count() + "种商品:" + XsUse.Sc + "店"

        ' Adds up quantity times price in cents over the goods list, e.g. 2×350 plus 1×5000
        ' gives 5700. This sum and the receipt name setting are passed along to build
        ' goods_detail.
        sNoSuccessPrint_float_je = 0
        For Each oItem As WFT_Goods_detail_Info_Class In ls_good
            sNoSuccessPrint_float_je += oItem.quantity * oItem.price
        Next

        WFT.goods_detail = WFT_Class.WFT_Tools.get_WFT_Goods_Para(sNoSuccessPrint_float_mc, CInt(sNoSuccessPrint_float_je), ls_good)


        RaiseEvent ShowVipForm("结账", "正在进行【威富通】结账....", "", False)
        Dim oReturn As New WFT_Pay_Return
        Dim sPayResult As String = ""
        Try
            oReturn = WFT.WFT_Pay()
            ' A Nothing response is replaced by a made-up BAD_NET failure. The result check
            ' then always gets an object and reports a network problem.
            If oReturn Is Nothing Then
                oReturn = New WFT_Pay_Return
                oReturn.code = "...."
                oReturn.status = "-1"
                oReturn.result_code = "BAD_NET"
                oReturn.err_code = "BAD_NET"
                oReturn.err_msg = "支付失败!网络可能发生问题!"
            End If
            ' is_Seek marks a response that came from a status query, so the result check
            ' reads it in SEEK mode instead of PAY mode.
            If oReturn.is_Seek = False Then
                sPayResult = WFT_Class.WFT_Tools.get_Return_Pay_Over("PAY", oReturn)
            Else
                sPayResult = WFT_Class.WFT_Tools.get_Return_Pay_Over("SEEK", oReturn)
            End If
            o3Pay_Return = oReturn

        Catch ex As Exception
            ShowFormFix("威富通", ex.Message, "", False)
            Write_log_Err(ex, "威富通", "", 1024000)

        Finally
            RaiseEvent ShowVipForm("结账", "正在进行【威富通】结账...", "", True)
        End Try

        If sPayResult = "OK" Then
            Return "OK"
        Else


            ' On failure the message is shown first. The order is then queried again, because
            ' the payment may have gone through even though the first answer failed. If the
            ' query reports "OK", the sale counts as paid.
            If sPayResult = "" Then sPayResult = "未知错误发生,支付失败"
            WeiXinTools.showMessage(sPayResult, WeiXinPayClass.frm_Message.Message_Icon.ERR, "系统提示", ContentAlignment.MiddleCenter)
            If sPayResult = "OK" Then Return sPayResult


            sPayResult = WFT.Seek_Pay_Err("OD", "")
            ' A blank query answer is turned into a network-failure message so the caller
            ' never gets empty text.
            If sPayResult.Trim = "" Then sPayResult = "网络故障,【威富通】本次支付失败"
            If sPayResult = "OK" Then Return sPayResult
            ShowFormFix("威富通", "【威富通】本次支付失败!", "", False)
            Return sPayResult

        End If

    End Function

    ''' <summary>
    ''' Builds at most 50 goods-detail lines for the gateway, with prices in cents taken at list
    ''' price lsj. Slots are kept back for two summary lines: one is "其他商品", for items beyond
    ''' the limit; the other shows the discount when the payable total Hjje differs from the sum
    ''' of list price times quantity.
    ''' </summary>
    Private Function get_WFT_Goods_List_V3() As List(Of WFT_Goods_detail_Info_Class)
        Dim oListGoods As New List(Of WFT_Class.WFT_Goods_detail_Info_Class)
        Dim oNewInfo As WFT_Goods_detail_Info_Class = Nothing
        Dim nI As Integer = 1
        Dim nILimit As Integer = 50
        Dim nYsJeAll As Decimal = 0
        Dim nYsJeCount As Decimal = 0
        Dim nXssl As Decimal = 0
        Dim nJe As Decimal = 0
        Dim bYhShow As Boolean = False
        Dim bYsShow As Boolean = False
        Dim nYsNumber As Integer = 0
        Dim sILimit_Val As String = ""

        sILimit_Val = Val(RIni(XsUse.Para.WcfParaSetupFile, "威富通", "电子小票明细个数", "50"))
        If sILimit_Val <= 0 Or sILimit_Val > 50 Then sILimit_Val = 50
        nILimit = CInt(sILimit_Val)

        nYsJeAll = Hjje(HjMode.XS)
        For Each xx1 As XsItemInfo In XsItems
            nXssl = Val(xx1.Xs.xssl.Value.ToString)
            nYsJeCount += Val(xx1.Xs.lsj.Value.ToString) * nXssl
            nYsNumber = nYsNumber + 1
        Next
        ' Example: 60 items with a discount makes the limit go from 50 to 49 and then 48. That
        ' gives 48 item lines plus the other-items line and the discount line, 50 in all.
        If nYsNumber > nILimit Then
            nILimit -= 1
            bYsShow = True
        End If
        ' Exactly 50 items with a discount also keeps back the other-items slot, because one
        ' item must move into it. Exactly 50 items without a discount keep all 50 item lines
        ' and add no summary line.
        If nYsNumber = nILimit And nYsJeCount <> nYsJeAll Then
            nILimit -= 1
            bYsShow = True
        End If
        If nYsJeCount <> nYsJeAll Then
            bYhShow = True
            nILimit -= 1
        End If
        ' Sums list price times quantity for the first nILimit items only. The other-items
        ' line gets the rest of the list total, beyond this sum.
        nI = 1
        nJe = 0
        For Each xx1 As XsItemInfo In XsItems
            nXssl = Val(xx1.Xs.xssl.Value.ToString)
            nJe += Val(xx1.Xs.lsj.Value.ToString) * nXssl
            If nI >= nILimit Then Exit For
            nI = nI + 1
        Next

        ' Adds one line per item up to the limit. The barcode tm is the id unless it is blank
        ' or one of the placeholder markers, in which case spno is used. Names pass through
        ' replaceWeb and get "(促)" when zkje is not zero.
        nI = 1
        For Each xx1 As XsItemInfo In XsItems
            If nI <= nILimit Then
                oNewInfo = New WFT_Goods_detail_Info_Class
                If ((xx1.Xs.tm.Value).ToString.Trim = "" Or (xx1.Xs.tm.Value).ToString.Trim = "-" Or (xx1.Xs.tm.Value).ToString.Trim = "无" Or (xx1.Xs.tm.Value).ToString.Trim = "(无)") Then
                    oNewInfo.goods_id = xx1.Xs.spno.Value
                Else
                    oNewInfo.goods_id = xx1.Xs.tm.Value
                End If
                oNewInfo.goods_name = xx1.Xs.longmc.Value
                oNewInfo.goods_name = replaceWeb(oNewInfo.goods_name)
                oNewInfo.price = CInt(Val(xx1.Xs.lsj.Value.ToString) * 100)
                nXssl = Val(xx1.Xs.xssl.Value.ToString)

                ' Quantity is rounded to a whole number by CInt, so a weighed 1.26 is sent as
                ' 1.
                oNewInfo.quantity = CInt(nXssl)
                If xx1.Xs.zkje.Value <> 0 Then
                    oNewInfo.goods_name += "(促)"
                End If

                nI += 1
                oListGoods.Add(oNewInfo)
            End If
            If nI > nILimit Then Exit For

        Next
        If bYsShow = True Then
            oNewInfo = New WFT_Goods_detail_Info_Class
            oNewInfo.goods_name = "其他商品"
            ' Sends the leftover list value as one unit. Example: list total 1000.00 and the
            ' listed items at 950.00 give a price of 5000 cents.
            oNewInfo.price = CInt((nYsJeCount - nJe) * 100) '其他 
            oNewInfo.quantity = 1
            oListGoods.Add(oNewInfo)
        End If
        If bYhShow = True Then
            oNewInfo = New WFT_Goods_detail_Info_Class
            ' The discount amount appears only in the name, in yuan (payable minus list
            ' total). Its price is 0, so it adds nothing to the summed amount.
            oNewInfo.goods_name = "已优惠:" & (nYsJeAll - nYsJeCount).ToString
            oNewInfo.price = 0
            oNewInfo.quantity = 1
            oListGoods.Add(oNewInfo)

        End If
        Return oListGoods
    End Function
    ''' <summary>
    ''' Refunds through the aggregated provider using the original payment's order id, sGmId. It
    ''' makes a new refund order id, and for EPAY and YLPAY it strips the dashes. The amount is
    ''' the negated sale amount times 100. It returns "OK" or failure text, or the exception
    ''' message if the call throws.
    ''' </summary>
    Private Function Pay_MiYa_TH(ByVal sPay_mode As String, ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByVal sGoods As String, ByRef o3Pay_Return As Object) As String
        Dim sAllOver As String = "ERR:支付错误!"
        Dim nMiYa_strIn_Para As New MiYa_strIn_Para
        Dim sResult_Str As New StringBuilder(2048 + 206)
        Dim OMiYa_strOut_Para As New MiYa_strOut_Para
        Dim sOneData As String = ""
        Dim sOneLen As Integer = 0
        Dim sTh_Od As String = ""
        sTh_Od = nMiYa_strIn_Para.Make_Th_Order_id()
        If UCase(sPay_mode) = "EPAY" Or UCase(sPay_mode) = "YLPAY" Then
            sTh_Od = Replace(sTh_Od, "-", "")
        End If

        nMiYa_strIn_Para.op_Mode = MiYa_strIn_Para.E_OP_Mode.REFUND
        nMiYa_strIn_Para.order_Id = sGmId
        nMiYa_strIn_Para.pos_Order_ID = ""
        nMiYa_strIn_Para.th_Order_Id = sTh_Od
        nMiYa_strIn_Para.pay_Je = CStr((0 - nXsJe) * 100)
        nMiYa_strIn_Para.Sc = XsUse.Sc
        nMiYa_strIn_Para.Sky = XsUse.Sky
        nMiYa_strIn_Para.Jqh = XsUse.Jqh
        nMiYa_strIn_Para.no_Onlyid_Bz = ""
        nMiYa_strIn_Para.backup_Str = ""
        nMiYa_strIn_Para.if_send_goodsInfo = "1"
        ' The request string is captured before the goods file is written. The file is then
        ' made just before the transfer call.
        sOneData = nMiYa_strIn_Para.Pay_String
        Try
            RaiseEvent ShowVipForm("第三方支付", "正在等待退款...【" & sPay_mode & "】", "", False)
            nMiYa_strIn_Para.make_Goods_File(sGoods)
            ' PayTrans writes the response into the preset-capacity buffer. Make_Property then
            ' parses Result_Str into return_Code, order_State and return_Msg.
            sOneLen = MiYa_Tools.PayTrans(sOneData, sResult_Str)
            OMiYa_strOut_Para.Result_Str = sResult_Str.ToString
            OMiYa_strOut_Para.pay_code = sGmId
            OMiYa_strOut_Para.order_id = nMiYa_strIn_Para.order_Id
            OMiYa_strOut_Para.order_pos_id = nMiYa_strIn_Para.pos_Order_ID
            OMiYa_strOut_Para.Make_Property()
            sAllOver = OMiYa_strOut_Para.Show_Str
            ' "000000" is the only code treated as success. Any other code gives code, state
            ' and message joined by spaces.
            If OMiYa_strOut_Para.return_Code = "000000" Then
                sAllOver = "OK"
            Else
                sAllOver = OMiYa_strOut_Para.return_Code & " " & OMiYa_strOut_Para.order_State & " " & OMiYa_strOut_Para.return_Msg
            End If
            o3Pay_Return = OMiYa_strOut_Para
            Return sAllOver
        Catch ex As Exception
            Return ex.Message
        Finally
            RaiseEvent ShowVipForm("第三方支付", "正在等待退款...【" & sPay_mode & "】", "", True)

        End Try

    End Function
    ''' <summary>
    ''' Queries the provider for the state of an order, using the same id as both the order and
    ''' the POS order. It raises no progress event and has no own handler, so an exception
    ''' reaches the caller's Try.
    ''' </summary>
    Private Function Pay_MiYa_Seek(ByVal sOrder_id As String) As String


        Dim sAllOver As String = "ERR:支付错误!"
        Dim nMiYa_strIn_Para As New MiYa_strIn_Para
        Dim sResult_Str As New StringBuilder(2048 + 206)
        Dim OMiYa_strOut_Para As New MiYa_strOut_Para
        Dim sOneData As String = ""
        Dim sOneLen As Integer = 0
        Dim sTh_Od As String = ""

        nMiYa_strIn_Para.op_Mode = MiYa_strIn_Para.E_OP_Mode.SEEK
        nMiYa_strIn_Para.pay_Code = ""
        nMiYa_strIn_Para.pay_Je = CStr(0)
        nMiYa_strIn_Para.Sc = XsUse.Sc
        nMiYa_strIn_Para.Sky = XsUse.Sky
        nMiYa_strIn_Para.Jqh = XsUse.Jqh
        nMiYa_strIn_Para.order_Id = sOrder_id
        nMiYa_strIn_Para.pos_Order_ID = nMiYa_strIn_Para.order_Id
        nMiYa_strIn_Para.th_Order_Id = ""
        nMiYa_strIn_Para.no_Onlyid_Bz = ""
        nMiYa_strIn_Para.backup_Str = ""
        nMiYa_strIn_Para.if_send_goodsInfo = "1"
        sOneData = nMiYa_strIn_Para.Pay_String
        sOneLen = MiYa_Tools.PayTrans(sOneData, sResult_Str)
        OMiYa_strOut_Para.Result_Str = sResult_Str.ToString
        OMiYa_strOut_Para.Make_Property()
        sAllOver = OMiYa_strOut_Para.Show_Str
        If OMiYa_strOut_Para.return_Code = "000000" Then
            sAllOver = "OK"
        Else
            sAllOver = OMiYa_strOut_Para.return_Code & " " & OMiYa_strOut_Para.order_State & " " & OMiYa_strOut_Para.return_Msg
        End If

        Return sAllOver
    End Function
    ''' <summary>
    ''' Takes a scan-code payment through the provider with a newly made order id and the amount
    ''' as a whole number of cents, e.g. 35.80 becomes "3580". When the first answer is not
    ''' success, the same order is queried once and a successful query turns the result into
    ''' "OK".
    ''' </summary>
    Private Function Pay_MiYa(ByVal sPay_mode As String, ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByVal sGoods As String, ByRef o3Pay_Return As Object) As String
        Dim sAllOver As String = "ERR:支付错误!"
        Dim nMiYa_strIn_Para As New MiYa_strIn_Para
        Dim sResult_Str As New StringBuilder(2048 + 206)
        Dim OMiYa_strOut_Para As New MiYa_strOut_Para
        Dim sOneData As String = ""
        Dim sOneLen As Integer = 0
        Dim sTh_Od As String = ""

        nMiYa_strIn_Para.op_Mode = MiYa_strIn_Para.E_OP_Mode.PAY
        nMiYa_strIn_Para.pay_Code = sGmId
        nMiYa_strIn_Para.pay_Je = CStr(CInt(nXsJe * 100))
        nMiYa_strIn_Para.Sc = XsUse.Sc
        nMiYa_strIn_Para.Sky = XsUse.Sky
        nMiYa_strIn_Para.Jqh = XsUse.Jqh
        nMiYa_strIn_Para.order_Id = nMiYa_strIn_Para.Make_Order_id()
        ' The scanned code is classified by type. EPAY and YLPAY orders drop the dashes from
        ' the order id, and the type also goes into the waiting message.
        sTh_Od = check_More_Pay_Type(sGmId)
        If sTh_Od = "EPAY" Or sTh_Od = "YLPAY" Then
            nMiYa_strIn_Para.order_Id = Replace(nMiYa_strIn_Para.order_Id, "-", "")
        End If
        nMiYa_strIn_Para.pos_Order_ID = nMiYa_strIn_Para.order_Id
        nMiYa_strIn_Para.th_Order_Id = ""
        nMiYa_strIn_Para.no_Onlyid_Bz = ""
        nMiYa_strIn_Para.backup_Str = ""
        nMiYa_strIn_Para.if_send_goodsInfo = "1"
        sOneData = nMiYa_strIn_Para.Pay_String
        Try
            RaiseEvent ShowVipForm("第三方支付", "正在等待支付...【" & sTh_Od & "】", "", False)
            nMiYa_strIn_Para.make_Goods_File(sGoods)
            sOneLen = MiYa_Tools.PayTrans(sOneData, sResult_Str)
            OMiYa_strOut_Para.Result_Str = sResult_Str.ToString
            OMiYa_strOut_Para.pay_code = sGmId
            OMiYa_strOut_Para.order_id = nMiYa_strIn_Para.order_Id
            OMiYa_strOut_Para.order_pos_id = nMiYa_strIn_Para.pos_Order_ID
            OMiYa_strOut_Para.Make_Property()
            sAllOver = OMiYa_strOut_Para.Show_Str
            If OMiYa_strOut_Para.return_Code = "000000" Then
                sAllOver = "OK"
            Else
                sAllOver = OMiYa_strOut_Para.return_Code & " " & OMiYa_strOut_Para.order_State & " " & OMiYa_strOut_Para.return_Msg
            End If
            If sAllOver <> "OK" Then
                Dim sSeekReturn As String = ""
                sSeekReturn = Pay_MiYa_Seek(OMiYa_strOut_Para.order_id)
                If sSeekReturn = "OK" Then
                    sAllOver = "OK"
                End If
            End If
            o3Pay_Return = OMiYa_strOut_Para
            Return sAllOver
        Catch ex As Exception
            Return ex.Message
        Finally
            ' Unlike the other calls, the closing event here passes an empty title and
            ' message.
            RaiseEvent ShowVipForm("", "", "", True)

        End Try


    End Function

    ''' <summary>
    ''' Takes or refunds an Alipay payment after loading the store's Alipay configuration. The
    ''' store is refused when app_Id, privateKeyPem or seller_id is blank. A negative amount
    ''' goes to the refund path and anything else to the payment path. It returns "OK" or the
    ''' failure text.
    ''' </summary>
    Private Function AliPay_V2(ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oAliReturn As Alipay_Return_V2, ByRef sOld_od As String) As String
        MakeAliPay_Partner_Key_V2()
        If alipay_Config_V2.app_Id.Trim = "" Or alipay_Config_V2.privateKeyPem.Trim = "" Or alipay_Config_V2.seller_id.Trim = "" Then
            ShowFormFix("支付宝V2", "您所在的门店没有开通【支付宝支付】功能！！", "", False)
            Return "ERR"
        End If
        XsUse.Text = ""

        Dim bIsBack As Boolean = False
        Dim sAliReturn As String = ""
        ' A negative amount means a return, e.g. -12.50 refunds 12.50.
        If nXsJe < 0 Then
            RaiseEvent ShowVipForm("支付宝退款V2", "正在访问支付宝服务器(V2)...", "", False)
            sAliReturn = StartBackAliPay_V2(nXsJe, oAliReturn)
            RaiseEvent ShowVipForm("支付宝退款V2", "正在访问支付宝服务器(V2)...", "", True)
            bIsBack = True
        Else
            Try
                RaiseEvent ShowVipForm("结账", "正在访问支付宝服务器(V2)...", "", False)
                sAliReturn = StartAliPay_V2(sGmId, nXsJe, oAliReturn, sText, sOld_od)
            Catch ex As Exception
                ' After an exception sAliReturn stays empty, so the check below treats the
                ' result as a failure.
                ShowErr(ex, "")
            Finally
                RaiseEvent ShowVipForm("结账", "正在访问支付宝服务器(V2)...", "", True)
            End Try
        End If
        ' This text passes back without another message form being shown.
        If sAliReturn = "没有扫描条码" Then Return sAliReturn
        If sAliReturn <> "OK" Then
            ShowFormFix("支付宝V2", sAliReturn, "", False)
            Return sAliReturn
        End If

        ' Even with "OK" text, a missing response object shows an error message to the
        ' operator.
        If oAliReturn Is Nothing Then
            ShowFormFix("支付宝V2", "支付宝支付错误,可能网络原因,可能其他原因", "", False)
            Return "ERR"
        Else
            ' On a successful refund sText gets the signed amount, e.g. "-12.50".
            If bIsBack = True Then
                sText = nXsJe.ToString
            End If
            Return "OK"
        End If

    End Function


End Class
