Imports ICCard_APP
Imports smartOneLight
Imports System.Data.SqlClient
Imports System.Xml
Imports IxdeTro.VIPCLASS
Imports Esc_Print
Imports ZipDbClass
Imports IniGale.Function_Ini
Imports WeiXinPayClass
Imports QQPayClass
Imports AliPayClass
Imports System.Linq
Imports Microcode.GlobalShare
Imports Seapos_WEB_Api_Class.Class_Json
Imports Microcode.JsonClass
Imports Microcode.Sql_Factory
Imports DbFactory
Imports Sql_Factory = DbFactory.Sql_Factory
Imports Alipay_Class_V2

Partial Public Class XsSetInfo
    Implements IDisposable



    ' For message box


    ''' <summary>
    ''' Older-protocol wallet entry point: a negative amount is a refund through
    ''' StartBackAliPay; zero or positive is a payment through StartAliPay. It returns "OK" on
    ''' success, otherwise the error text. Most failures are shown to the cashier here, but
    ''' "没有扫描条码" is returned without a message.
    ''' </summary>
    Private Function AliPay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oAliReturn As AliPayClass.AliPayReturn, ByRef sOld_od As String) As String
        ' Partner and Key are checked right after this call; if either is blank, the payment
        ' stops with "ERR" and the shop is told the function is not enabled.
        MakeAliPay_Partner_Key()
        If AliPayClass.com.Alipay.Config.Partner.Trim = "" Or AliPayClass.com.Alipay.Config.Key.Trim = "" Then
            ShowFormFix("支付宝", "您所在的门店没有开通【支付宝支付】功能！！", "", False)
            Return "ERR"
        End If
        XsUse.Text = ""
        Dim bShowJe As Boolean = False

        Dim sResult As String = ""
        ' Refunds skip the ShowVipForm pair. bShowJe makes a successful refund write the
        ' signed amount back into sText, e.g. nXsJe -30.00 gives "-30.00".
        If nXsJe < 0 Then
            sResult = StartBackAliPay(nXsJe, oAliReturn)
            bShowJe = True

        Else
            Try
                ' ShowVipForm is raised with False before the call and with True in Finally,
                ' so the second raise happens even when StartAliPay throws.
                RaiseEvent ShowVipForm("结账", "支付宝服务器....", "", False)
                sResult = StartAliPay(sGmId, nXsJe, oAliReturn, sText, sOld_od)

            Catch ex As Exception
                smartOneLight.Tools.ShowErr(ex, "")
            Finally
                RaiseEvent ShowVipForm("结账", "支付宝服务器....", "", True)
            End Try

        End If

        If sResult = "没有扫描条码" Then
            Return sResult
        End If
        If sResult <> "OK" Then
            ShowFormFix("支付宝", sResult, "", False)
            Return sResult
        End If

        ' A result of "OK" with no response object is still reported to the cashier as a
        ' payment error.
        If oAliReturn Is Nothing Then
            ShowFormFix("支付宝", "支付宝支付错误,可能网络原因,可能其他原因", "", False)
            Return "支付宝支付错误,可能网络原因,可能其他原因"
        End If
        If bShowJe Then
            sText = nXsJe.ToString()
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Newer-protocol refund, in three steps. It finds the original order number from the
    ''' amount and _CancKey, queries that order, and refunds only when is_Can_refund reads "OK".
    ''' Failures are shown in a message box, and their text is returned.
    ''' </summary>
    Private Function StartBackAliPay_V2(nJe As Decimal, ByRef oAliReturn As Alipay_Return_V2) As String
        '退单
        Dim sOldOd As String = ""
        Dim oAli As New AliPay_Order_V2

        ' sOldOd is checked straight after this call; if it is still blank, the refund stops
        ' before any order is queried.
        Tools_V2.getBackOrder(sOldOd, nJe, XsUse._CancKey)
        If sOldOd.Trim = "" Then
            Return "没有得到正确的订单号"
        End If

        oAliReturn = oAli.Seek_Order(sOldOd)
        Dim sResult As String = oAliReturn.Seek_Return.is_Can_refund

        If sResult <> "OK" Then
            Tools_V2.showMessage("不允许退款!" & vbNewLine & sResult, Alipay_Class_V2.frm_Message.Message_Icon.Error_, "查询失败!!", System.Drawing.ContentAlignment.MiddleCenter)
            Return sResult
        End If

        ' Refund amounts arrive negative, so -nJe sends a positive sum, e.g. nJe -30 refunds
        ' 30. Store, till and cashier are passed to the refund call.
        oAliReturn = oAli.refund_Order(sOldOd, -nJe, XsUse.Sc, XsUse.Jqh, XsUse.Sky)
        If oAliReturn.Refund_Return.isError Then
            Tools_V2.showMessage(oAliReturn.Refund_Return.error_String, Alipay_Class_V2.frm_Message.Message_Icon.Error_, "退款失败!!", System.Drawing.ContentAlignment.MiddleCenter)
            Return oAliReturn.Refund_Return.error_String
        End If
        Return "OK"

    End Function

    ''' <summary>
    ''' Older-protocol refund. It looks up the original order and queries it, which also yields
    ''' the trade number and buyer id. It continues only if getSeekState returns "OK", then
    ''' refunds under a new request id and logs the result.
    ''' </summary>
    Private Function StartBackAliPay(ByVal nJe As Decimal, ByRef oAliReturn As AliPayClass.AliPayReturn) As String
        Dim sSc As String = ""

        If UCase(XsUse.Sc) = "ALL_" Then
            sSc = "99"
        Else
            sSc = XsUse.Sc
        End If

        '退单
        Dim sOldOd As String = ""
        AliPayClass.Tools.getBackOrder(sOldOd, nJe, XsUse._CancKey)

        If sOldOd.Trim = "" Then
            Return "没有得到正确的订单号"
        End If

        Dim sTrade_No As String = ""

        Dim sUser_id As String = ""
        ' Operator text for the refund. With Sc "01", alipay_no_bz "A", Jqh "3", Sky "1002"
        ' and nJe -30, it reads "退款:01A-3-1002[-30]元".
        Dim sAllText As String = "退款:" & XsUse.Sc & XsUse.Para.alipay_no_bz.Value & "-" & XsUse.Jqh & "-" & XsUse.Sky & "[" & nJe.ToString & "]元"
        Dim sNoBack As String = XsUse.Sc & " - " & XsUse.Jqh & " - " & XsUse.Sky
        oAliReturn = AliPayClass.Tools.SeekOrder(sOldOd, "", sTrade_No, sUser_id)

        Dim sSqlString As String = AliPayClass.Tools.getSeekState(oAliReturn)
        If sSqlString <> "OK" Then
            Return sSqlString
        End If

        ' Each refund attempt gets its own Guid as the request id. On success, it is kept in
        ' _BackJeOnlyid and logged on the "BD:" line.
        Dim sNewOd As String = Guid.NewGuid().ToString

        oAliReturn = AliPayClass.Tools.refundOrder(sOldOd, "", sNewOd, -nJe, sNoBack, sAllText, sTrade_No, sUser_id)
        Dim sResult As String = ""

        sResult = AliPayClass.Tools.getBackString(oAliReturn)
        ' Only a successful refund is logged: the request id, the original order, trade
        ' number, buyer, amount and operator text, framed by separator lines.
        If sResult = "OK" Then
            oAliReturn._BackJeOnlyid = sNewOd
            Dim ss As String = "退单成功:OD:" & sOldOd & _
            " TD:" & oAliReturn.Reaponse.trade_no & _
            " UD:" & oAliReturn.Reaponse.buyer_user_id & _
            " Je:" & nJe.ToString & _
            " Op_ID:" & sAllText
            WriteAliPay("====================================")
            WriteAliPay("BD:" & oAliReturn._BackJeOnlyid)
            WriteAliPay(ss)
            WriteAliPay("====================================")
        End If

        Return sResult

    End Function

    ''' <summary>
    ''' Builds the item list sent with a newer-protocol payment, capped at the INI count, which
    ''' falls back to 50 when it is 0 or below or above 50. One slot is given up for a "其他商品"
    ''' line that carries the price of the items left out. Another slot is given up for a "已优惠"
    ''' line when the list price total differs from Hjje(HjMode.XS).
    ''' </summary>
    Private Function getNowSaleAliPayList_V2() As List(Of Alipay_Goods_Detail_V2)

        Dim oListV2 As New List(Of Alipay_Goods_Detail_V2)

        Dim A_v2 As Alipay_Goods_Detail_V2 = Nothing

        Dim nIndex As Integer = 1
        Dim nMaxItem As Integer = 50
        Dim nTotJe As Decimal = 0
        Dim nNowJe As Decimal = 0
        Dim nSl As Decimal = 0
        Dim nHjje As Decimal = 0
        Dim bIsHasOther As Boolean = False
        Dim bIsHasDisc As Boolean = False
        Dim nRow As Integer = 0
        Dim sICount As String = ""

        ' Val turns a missing or non-numeric INI value into 0, and the range check below then
        ' resets it to 50.
        sICount = Val(RIni(XsUse.Para.WcfParaSetupFile, "支付宝", "电子小票明细个数", "50"))

        If sICount <= 0 Or sICount > 50 Then
            sICount = 50
        End If
        nMaxItem = Val(sICount)

        nHjje = Hjje(HjMode.XS)

        For Each R As XsItemInfo In XsItems
            nSl = Val(R.Xs.xssl.value.ToString)
            nTotJe += Val(R.Xs.lsj.value.ToString) * nSl
            nRow += 1
        Next
        ' Worked example: 60 rows, cap 50 and no discount gives 49 item lines plus one "其他商品"
        ' line. With a discount as well, it gives 48 items, then other, then discount, which
        ' still makes 50 lines.
        If nRow > nMaxItem Then
            nMaxItem -= 1
            bIsHasOther = True
        End If
        ' A sale of exactly the cap with a discount also needs the "其他商品" line. For 50 rows,
        ' nMaxItem drops to 49 here and to 48 below, so items 49 and 50 go into "其他商品".
        If nRow = nMaxItem And nTotJe <> nHjje Then
            nMaxItem -= 1
            bIsHasOther = True
        End If
        If nTotJe <> nHjje Then
            bIsHasDisc = True
            nMaxItem -= 1
        End If

        nIndex = 1

        nNowJe = 0

        ' Sums the list price × quantity of the same first nMaxItem rows that the next loop
        ' emits. "其他商品" is priced nTotJe - nNowJe, so the line prices add up to the
        ' undiscounted total.
        For Each R As XsItemInfo In XsItems
            nSl = Val(R.Xs.xssl.value.ToString)
            nNowJe += Val(R.Xs.lsj.value.ToString) * nSl
            If nIndex < nMaxItem Then
                nIndex += 1
            Else
                Exit For
            End If
        Next

        nIndex = 1

        For Each R As XsItemInfo In XsItems
            If nIndex <= nMaxItem Then
                A_v2 = New Alipay_Goods_Detail_V2

                ' A blank barcode, or one of the placeholders "-", "无" or "(无)", falls back to
                ' the item number and leaves alipay_goods_id unset. A real barcode fills both
                ' ids.
                If R.Xs.tm.value.ToString.Trim = "" Or R.Xs.tm.value.ToString.Trim = "-" Or R.Xs.tm.value.ToString.Trim = "无" Or R.Xs.tm.value.ToString.Trim = "(无)" Then
                    A_v2.goods_id = R.Xs.spno.value
                Else
                    A_v2.goods_id = R.Xs.tm.value
                    A_v2.alipay_goods_id = A_v2.goods_id
                End If
                A_v2.goods_name = R.Xs.longmc.value
                A_v2.goods_name = replaceWeb(A_v2.goods_name)
                A_v2.price = R.Xs.lsj.value.ToString
                nSl = Val(R.Xs.xssl.value.ToString)
                A_v2.quantity = nSl
                ' Items with a nonzero discount amount get "(促)" added to their name after
                ' cleaning, so that suffix is never stripped.
                If R.Xs.zkje.value <> 0 Then
                    A_v2.goods_name += "(促)"
                End If
                nIndex += 1
                oListV2.Add(A_v2)
            End If
            If nIndex > nMaxItem Then Exit For
        Next

        If bIsHasOther Then
            A_v2 = New Alipay_Goods_Detail_V2
            A_v2.goods_name = "其他商品"
            A_v2.price = nTotJe - nNowJe
            A_v2.quantity = 1
            oListV2.Add(A_v2)
        End If

        ' The discount line has price 0 and shows Hjje minus the list total. For a list total
        ' of 100 and a Hjje of 92, it reads "已优惠:-8".
        If bIsHasDisc Then
            A_v2 = New Alipay_Goods_Detail_V2
            A_v2.goods_name = "已优惠:" & (nHjje - nTotJe).ToString
            A_v2.price = 0
            A_v2.quantity = 1
            oListV2.Add(A_v2)
        End If

        Return oListV2

    End Function
    ''' <summary>
    ''' Older-protocol version of the capped item list, with the same slot rules as
    ''' getNowSaleAliPayList_V2. Only an empty barcode falls back to the item number here; the
    ''' "-", "无" and "(无)" placeholders are sent as barcodes.
    ''' </summary>
    Private Function getNowSaleAliPayList() As List(Of AliPayClass.Goods_Detail)
        Dim AliList As New List(Of AliPayClass.Goods_Detail)

        Dim A As AliPayClass.Goods_Detail = Nothing

        Dim nIndex As Integer = 1
        Dim nMaxItem As Integer = 50
        Dim nTotJe As Decimal = 0
        Dim nNowJe As Decimal = 0
        Dim nSl As Decimal = 0
        Dim nHjje As Decimal = 0
        Dim bIsHasOther As Boolean = False
        Dim bIsHasDisc As Boolean = False
        Dim nRow As Integer = 0
        Dim sICount As String = ""

        sICount = Val(RIni(XsUse.Para.WcfParaSetupFile, "支付宝", "电子小票明细个数", "50"))

        If sICount <= 0 Or sICount > 50 Then
            sICount = 50
        End If
        nMaxItem = Val(sICount)

        nHjje = Hjje(HjMode.XS)

        For Each R As XsItemInfo In XsItems

            nSl = Val(R.Xs.xssl.value.ToString)
            nTotJe += Val(R.Xs.lsj.value.ToString) * nSl
            nRow += 1
        Next
        If nRow > nMaxItem Then
            nMaxItem -= 1
            bIsHasOther = True
        End If
        If nRow = nMaxItem And nTotJe <> nHjje Then
            nMaxItem -= 1
            bIsHasOther = True
        End If
        If nTotJe <> nHjje Then
            bIsHasDisc = True
            nMaxItem -= 1
        End If


        nIndex = 1
        nNowJe = 0

        For Each R As XsItemInfo In XsItems
            nSl = Val(R.Xs.xssl.value.ToString)
            nNowJe += Val(R.Xs.lsj.value.ToString) * nSl
            If nIndex < nMaxItem Then
                nIndex += 1
            Else
                Exit For
            End If
        Next
        nIndex = 1

        For Each R As XsItemInfo In XsItems
            If nIndex <= nMaxItem Then
                A = New AliPayClass.Goods_Detail

                If R.Xs.tm.value.ToString.Trim = "" Then
                    A.goodsId = R.Xs.spno.value
                Else
                    A.goodsId = R.Xs.tm.value
                End If
                A.goodsName = R.Xs.longmc.value
                A.goodsName = replaceWeb(A.goodsName)
                A.price = R.Xs.lsj.value.ToString
                nSl = Val(R.Xs.xssl.value.ToString)
                A.quantity = nSl

                If R.Xs.zkje.value <> 0 Then
                    A.goodsName += "(促)"
                End If
                nIndex += 1
                AliList.Add(A)
            End If
            If nIndex > nMaxItem Then Exit For
        Next

        If bIsHasOther Then
            A = New AliPayClass.Goods_Detail
            A.goodsName = "其他商品"
            A.price = nTotJe - nNowJe
            A.quantity = 1
            AliList.Add(A)
        End If

        If bIsHasDisc Then
            A = New AliPayClass.Goods_Detail
            A.goodsName = "已优惠:" & (nHjje - nTotJe).ToString
            A.price = 0
            A.quantity = 1
            AliList.Add(A)
        End If

        Return AliList

    End Function

    ''' <summary>
    ''' Strips &amp; ? ' = CR LF \ / , ; @ ^ and spaces from item names, and turns + into _. For
    ''' example, "Cola 1.5L+Ice/2" becomes "Cola1.5L_Ice2".
    ''' </summary>
    Private Function replaceWeb(ByVal sString As String) As String
        Dim sResult As String = sString
        sResult = Replace(sResult, "&", "")
        sResult = Replace(sResult, "?", "")
        sResult = Replace(sResult, "'", "")
        sResult = Replace(sResult, "=", "")
        sResult = Replace(sResult, vbLf, "")
        sResult = Replace(sResult, vbCr, "")
        sResult = Replace(sResult, "\", "")
        sResult = Replace(sResult, "/", "")
        sResult = Replace(sResult, ",", "")
        sResult = Replace(sResult, ";", "")
        sResult = Replace(sResult, "@", "")
        sResult = Replace(sResult, "^", "")
        sResult = Replace(sResult, "+", "_")
        sResult = Replace(sResult, " ", "")

        Return sResult


    End Function
    ''' <summary>
    ''' Newer-protocol payment. It returns "没有扫描条码" for an empty code, builds the item list,
    ''' places the order, and treats a missing response as a network failure. An error that has
    ''' a trade number opens the cancel dialog, and a pending payment opens the wait dialog.
    ''' </summary>
    Private Function StartAliPay_V2(ByVal sGmId As String, ByVal nJe As Decimal, ByRef oAliReturn As Alipay_Return_V2, ByVal sInfo As String, ByRef sOld_od As String) As String


        If sGmId.Trim = "" Then
            Return "没有扫描条码"
        End If

        Dim AlipayList_V2 As List(Of Alipay_Goods_Detail_V2) = getNowSaleAliPayList_V2()

        ' The scanned payment code is passed to Make_Order in this position, and sOld_od is
        ' passed ByRef alongside it.
        Dim sOut_Order As String = sGmId

        Dim sTrade_No As String = ""

        Dim sUser_id As String = ""
        Dim sAllText As String = XsUse.Sc & XsUse.Para.alipay_no_bz.Value & "-" & XsUse.Jqh & "-" & XsUse.Sky

        Dim oAliPay_V2 As New Alipay_Class_V2.AliPay_Order_V2

        If sInfo.Contains("会员充值") Then
            AlipayList_V2.Clear()

            Dim A As New Alipay_Goods_Detail_V2()
            A.alipay_goods_id = "示例会员"
            A.goods_name = "会员充值"
            A.body = "会员充值"
            A.goods_category = "会员"
            A.goods_id = sInfo
            A.quantity = "1"
            A.price = nJe.ToString
            AlipayList_V2.Add(A)
        End If

        oAliReturn = oAliPay_V2.Make_Order(AlipayList_V2, sOut_Order, sAllText, "", nJe, XsUse.Sc & XsUse.Para.alipay_no_bz.Value, XsUse.Jqh, XsUse.Sky, sOld_od, "", "", "92-")

        If oAliReturn Is Nothing Then
            ShowFormFix("支付宝V2", "支付时发成网络问题!请稍后再试，如果顾客手机显示支付,请联系财务!", "", False)
            Return "支付时发成网络问题!请稍后再试，如果顾客手机显示支付,请联系财务!"
        End If

        ' On an error with no trade number, the error text is returned. When a trade number
        ' exists, frm_Canc_Pay gets the order details, and the fixed "支付出错,撤销成功!" is returned
        ' once the dialog closes.
        If oAliReturn.Pay_Return.isError Then
            Tools_V2.showMessage(oAliReturn.Pay_Return.error_String, Alipay_Class_V2.frm_Message.Message_Icon.Error_, "支付错误!!", System.Drawing.ContentAlignment.MiddleCenter)
            If oAliReturn.Pay_Return.alipay_trade_pay_response.trade_no Is Nothing Then
                Return oAliReturn.Pay_Return.error_String
            Else
                Dim frm As New frm_Canc_Pay
                frm.oALI = oAliPay_V2
                frm.Je = oAliReturn.Pay_Return.alipay_trade_pay_response.total_amount
                frm.OD = oAliReturn.Pay_Return.alipay_trade_pay_response.out_trade_no
                frm.TD = oAliReturn.Pay_Return.alipay_trade_pay_response.trade_no
                frm.UD = oAliReturn.Pay_Return.alipay_trade_pay_response.buyer_user_id

                frm.ShowDialog()

                Return "支付出错,撤销成功!"
            End If

        End If
        ' The buyer has not confirmed yet. frm_wait_Pay runs modally, and its P_Return becomes
        ' this method's result, so only the form decides whether "OK" reaches the caller.
        If oAliReturn.Pay_Return.is_WaitPay Then
            Dim frm As New Alipay_Class_V2.frm_wait_Pay
            frm.oALI = oAliPay_V2
            frm.Je = oAliReturn.Pay_Return.alipay_trade_pay_response.total_amount
            frm.OD = oAliReturn.Pay_Return.alipay_trade_pay_response.out_trade_no
            frm.TD = oAliReturn.Pay_Return.alipay_trade_pay_response.trade_no
            frm.UD = oAliReturn.Pay_Return.alipay_trade_pay_response.buyer_user_id

            frm.ShowDialog()
            Dim stmp As String = frm.P_Return
            Return stmp
        End If

        Return "OK"
    End Function
    ''' <summary>
    ''' Older-protocol payment. It builds the item list and a time-based outgoing order number,
    ''' places the order, and then handles two reply markers. "【已经撤单】" triggers a cancel call,
    ''' and "【等待处理】" starts polling. Only a final "OK" is logged as paid.
    ''' </summary>
    Private Function StartAliPay(ByVal sGmId As String, ByVal nJe As Decimal, ByRef oAliReturn As AliPayClass.AliPayReturn, ByVal sInfo As String, ByRef sOld_od As String) As String

        Dim sSc As String = ""

        ' The order prefix is "97" followed by the store code, e.g. Sc "01" gives "9701". The
        ' code "ALL_", in any case, maps to "9799".
        If UCase(XsUse.Sc) = "ALL_" Then
            sSc = "9799"
        Else
            sSc = "97" & XsUse.Sc
        End If


        Dim AlipayList As List(Of AliPayClass.Goods_Detail) = getNowSaleAliPayList()

        ' The order number is made from the prefix, alipay_no_bz, the till and a
        ' yyMMdd-HHmm-ssfff timestamp, so each attempt is unique to the millisecond per till.
        Dim sOut_Order As String = AliPayClass.Tools.getGuidString(sSc & XsUse.Para.alipay_no_bz.Value & XsUse.Jqh & "-" & Format(Date.Now, "yyMMdd-HHmm-ssfff"), 3, "Q")


        Dim sGm As String = sGmId
        If sGm.Trim = "" Then
            Return "没有扫描条码"
        End If

        Dim sTrade_No As String = ""

        Dim sUser_id As String = ""
        Dim sAllText As String = XsUse.Sc & XsUse.Para.alipay_no_bz.Value & "-" & XsUse.Jqh & "-" & XsUse.Sky

        ' A member recharge replaces the item list with a single line that carries sInfo as
        ' goodsId and the full amount as its price.
        If sInfo.Contains("会员充值") Then
            AlipayList.Clear()

            Dim A As New AliPayClass.Goods_Detail
            A.goodsId = sInfo
            A.quantity = "1"
            A.price = nJe.ToString
            AlipayList.Add(A)
        End If


        ' sOld_od is handed back before the order call, so the caller has the order number
        ' even when the payment fails.
        sOld_od = sOut_Order
        oAliReturn = AliPayClass.Tools.MakeOrder(AlipayList, sGm, sAllText, nJe, sOut_Order, XsUse.Sc & XsUse.Para.alipay_no_bz.Value, "50", sTrade_No, sUser_id)

        Dim sSqlString As String = ""
        Dim CancelRet As AliPayClass.AliPayReturn = Nothing

        sSqlString = AliPayClass.Tools.getErrString(oAliReturn)

        ' When the cancel succeeds, the flow goes on with sSqlString still holding the marker
        ' text, and that text is returned as the error.
        If sSqlString.Contains("【已经撤单】") Then
            CancelRet = AliPayClass.Tools.CancelOrder(sOut_Order, "", sAllText, sTrade_No, sUser_id)
            Dim CancelString As String = ""
            Dim Showtext As String = ""
            CancelString = AliPayClass.Tools.getCancleString(CancelRet)
            If CancelString <> "OK" Then

                WriteAliPay("撤销失败:OD:" & sOut_Order & _
                " TD:" & CancelRet.Reaponse.trade_no & _
                " UD:" & CancelRet.Reaponse.buyer_user_id & _
                " Je:" & nJe.ToString & _
                " Op_ID:" & sAllText)

                Showtext += "撤销此单失败【请人工撤销】【撤销失败】" & vbNewLine
                Showtext += "-------------------------------" & vbNewLine
                Showtext += "OD:" & sOut_Order & vbNewLine
                Showtext += "TD:" & CancelRet.Reaponse.trade_no & vbNewLine
                Showtext += "JE:" & nJe.ToString & vbNewLine
                Showtext += "OP_ID:" & sAllText & vbNewLine
                Showtext += "-------------------------------" & vbNewLine
                Showtext += " " & vbNewLine
                Showtext += " " & vbNewLine
                Showtext += " " & vbNewLine
                Showtext += " " & vbNewLine


                ' Prints the manual-cancel notice twice when receipt printing is on, then
                ' returns it as the error text.
                If XsUse.isTrue(XsUse.Para.Print.Value) Then
                    PrintString(Showtext)
                    PrintString(Showtext)
                End If

                Return Showtext

            End If

        End If


        ' Polls the pending payment, using the trade and buyer ids from the first reply when
        ' one exists. The poll result replaces sSqlString, and a "【撤销失败】" result is printed
        ' twice when printing is on.
        If sSqlString.Contains("【等待处理】") Then
            Dim sTrade_No2 As String = ""
            Dim sUser_id2 As String = ""
            If Not oAliReturn Is Nothing Then
                sTrade_No2 = oAliReturn.Reaponse.trade_no
                sUser_id2 = oAliReturn.Reaponse.buyer_user_id
            End If
            sSqlString = AliPayClass.Tools.WaitPay_AliPay(sOut_Order, sTrade_No2, sUser_id2, nJe, sAllText, XsUse._CancKey)
            If sSqlString.Contains("【撤销失败】") Then
                If XsUse.isTrue(XsUse.Para.Print.Value) Then
                    PrintString(sSqlString)
                    PrintString(sSqlString)
                End If
            End If


        End If

        If sSqlString = "OK" Then
            WriteAliPay("支付成功:OD:" & sOut_Order & _
            " TD:" & If(oAliReturn Is Nothing, "", oAliReturn.Reaponse.trade_no) & _
            " UD:" & If(oAliReturn Is Nothing, "", oAliReturn.Reaponse.buyer_user_id) & _
            " Je:" & nJe.ToString & _
            " Op_ID:" & sAllText)
        End If

        Return sSqlString

    End Function


    ''' <summary>
    ''' Enters settlement mode with only the payment-change notification. It skips the customer
    ''' display, vouchers, member and IC card steps that JZMore runs, and does nothing when
    ''' there is no sale or the till is already settling.
    ''' </summary>
    Private Sub JzChgJzMode()

        If NoXs() Then Return

        If XsUse Is Nothing Then Return

        If XsMode = UiMode.JzMode Then Return

        XsMode = UiMode.JzMode

        ' XsFkBeginChange and XsFkEndChange are called as a pair with "CHANGE" right after the
        ' mode switch, the same as in JZMore.
        XsFkBeginChange("CHANGE")
        XsFkEndChange("CHANGE")

    End Sub

    ''' <summary>
    ''' Leaves settlement mode only when no payment lines exist. Then it raises EClearXj,
    ''' returns to sale mode, clears the globals and returns True. If payments exist it prompts
    ''' for payment info, and outside settlement mode it returns False.
    ''' </summary>
    Public Function clear_Xj_Bar() As Boolean
        If XsMode = UiMode.JzMode Then
            If XsFkItems.Count <= 0 Then
                RaiseEvent EClearXj()
                XsMode = UiMode.SaleMode
                ClearExistsGlobal()
                Return True
            Else
                XsUse.DisplayText = "已经进行结账小计!请输入付款信息"
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Toggles settlement. In settlement mode it leaves only if there are no payment lines,
    ''' like clear_Xj_Bar. Otherwise it enters settlement: it shows the receipt on the display
    ''' if enabled, switches the mode, notifies the payment change, primes vouchers, then
    ''' auto-settles the member card and the IC card.
    ''' </summary>
    Public Sub JZMore(Optional ByVal dForceVipJzMode As Boolean = False)

        If NoXs() Then Return

        If XsUse Is Nothing Then Return

        XjOk = True

        If XsMode = UiMode.JzMode Then
            If XsFkItems.Count <= 0 Then
                RaiseEvent EClearXj()
                XsMode = UiMode.SaleMode
                ClearExistsGlobal()
            Else
                XsUse.DisplayText = "已经进行结账小计!请输入付款信息"
            End If
        Else
            XsUse.Text = ""
            If XsUse.isTrue(XsUse.Para.Ifshow.Value) Then
                ' Customer receipt display is shown only when the Ifshow setting is true; the
                ' mode switch happens either way.
                EscDisPlay.PrintData.PrintData(_RowAttach.DjRow3)
            End If

            XsMode = UiMode.JzMode

            XsFkBeginChange("CHANGE")
            XsFkEndChange("CHANGE")


            If Not Vou_Item Is Nothing Then
                Vou_Item.Vou_Flash_Pay("")
                Vou_Item.Vou_Red_Pay("")
            End If

            If XsUse.VipMode Then
                If (isCanAutoJz(dForceVipJzMode)) Then
                    ' JzVipLy runs before JzVip on the first card item, so _SaleCardItems must
                    ' hold an entry whenever isCanAutoJz returns True.
                    JzVipLy(_SaleCardItems(0))
                    JzVip(_SaleCardItems(0))
                End If


            End If

            If Not Xs_IC_Card Is Nothing Then
                ' IC card settlement errors are shown and swallowed, so the till stays in
                ' settlement mode and the cashier can pay another way.
                Try
                    JZ_IC_Card(Xs_IC_Card)
                Catch ex As Exception
                    smartOneLight.Tools.ShowErr(ex, "")
                End Try


            End If


        End If

    End Sub

    ''' <summary>
    ''' Returns True and tells the cashier there is no payment info when the payment list is
    ''' empty, clearing the input text first.
    ''' </summary>
    Private Function NoXsFk() As Boolean
        If XsFkItems.Count <= 0 Then
            XsUse.Text = ""
            XsUse.DisplayText = "没有付款信息!!请确认按键是否正确..."
            Return True
        End If
        Return False
    End Function

End Class
