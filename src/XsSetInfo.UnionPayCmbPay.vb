Imports System.Xml.Serialization
Imports System.Drawing.Printing
Imports SmartOneLight.Tools
Imports SmartOneLight
Imports YL_Face_Pay

Partial Public Class XsSetInfo : Implements IDisposable

    ''' <summary>
    ''' Runs a refund through YL_Pay. nXsJe is expected to be positive, and the scan form is shown
    ''' the negated amount. Returns "OK" or an error text, and hands the provider's result back
    ''' through oPay_Seek_Return.
    ''' </summary>
    Private Function start_YL_Refund(ByVal nXsJe As Decimal, ByVal oYLPay As YLPay.YL_Pay, ByRef oPay_Seek_Return As YLPay.YL_Return) As String
        Dim oForm As New YLPay.frm_Get_Dynamic_Id
        Dim sDynamic_Id As String = ""

        oForm.ShowMode = YLPay.YL_Tools.E_Get_Id_Mode.退货码
        oForm.Je = -nXsJe
        oForm.ShowDialog()
        sDynamic_Id = oForm.sDynamic_Id
        oForm.Dispose()
        ' An empty scan stops before any refund parameter is set. This path alone returns its
        ' message with an "ERR:" prefix.
        If sDynamic_Id = "" Then
            TonLinkPay.TonLink_Tools.showMessage("没有扫描退货码!", TonLinkPay.frm_TL_Message.Message_Icon.错误, "系统提示", ContentAlignment.MiddleCenter)
            Return "ERR:没有扫描退货码!"
        End If
        ' Converts to cents with Int, which floors, so 12.349 becomes 1234.
        oYLPay.Refund_Para.transactionAmount = CInt(Int(nXsJe * 100))
        oYLPay.Refund_Para.storeId = Me.XsUse.Sc
        oYLPay.Refund_Para.operatorId = Me.XsUse.Jqh
        ' The scanned refund code is sent as the original order id, so it decides which order is
        ' refunded.
        oYLPay.Refund_Para.originalOrderId = sDynamic_Id

        Dim sError1 As String = ""
        Dim sText1 As String = ""
        RaiseEvent ShowVipForm("结账", "正在进行【银联支付退款】....", "", False)
        oPay_Seek_Return = oYLPay.Refund()
        RaiseEvent ShowVipForm("结账", "正在进行【银联支付退款】....", "", True)
        ' On failure the text from Show_Info is both shown as a warning and returned, so the
        ' caller gets exactly what the cashier saw.
        If oPay_Seek_Return.is_Success("REFUND") Then
            sError1 = "OK"
        Else
            sError1 = oPay_Seek_Return.Show_Info()
        End If
        If sError1 = "OK" Then
            Return "OK"
        Else
            YLPay.YL_Tools.showMessage(sError1, YLPay.frm_YL_Message.Message_Icon.警告, "系统提示", ContentAlignment.MiddleCenter)
            Return sError1
        End If
    End Function

    ''' <summary>
    ''' Sends a scan-code payment through YL_Pay with an itemized goods list. sGmId is the scanned
    ''' pay code. Returns "OK", "ERR" if Pay throws, or the provider's failure text.
    ''' </summary>
    Private Function starYLPay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByVal oYlPay As YLPay.YL_Pay, ByRef oYL_Pay_Return As YLPay.YL_Return, ByVal sInfo As String, ByRef sOld_od As String) As String
        Dim sError1 As String = "ERR"
        Dim sText1 As String = ""
        Dim oResult As String = ""
        '获取商品
        Dim goods As List(Of YLPay.YL_Pay_Goods) = get_Yl_Goods(CInt(nXsJe * 100))
        ' The goods list above gets its total from CInt, which rounds half to even, while the
        ' transaction amount uses Int. The two agree only when nXsJe has at most two decimals:
        ' 10.015 gives 1002 cents there and 1001 here.
        oYlPay.Pay_Para.storeId = Me.XsUse.Sc
        oYlPay.Pay_Para.operatorId = Me.XsUse.Jqh
        oYlPay.Pay_Para.payCode = sGmId
        ' Int followed by ToString and CInt gives the same value as Int alone, the floored cent
        ' amount.
        oYlPay.Pay_Para.transactionAmount = CInt(Int(nXsJe * 100).ToString)
        RaiseEvent ShowVipForm("结账", "正在进行【新银联支付】....", "", False)
        ' If Pay throws, the error is shown and "ERR" returned, and Finally still raises the
        ' closing event. On success the closing event is raised twice, once in the Try and once in
        ' Finally.
        Try
            oYL_Pay_Return = oYlPay.Pay(goods)
            RaiseEvent ShowVipForm("结账", "正在进行【新银联支付】....", "", True)
        Catch ex As Exception
            SmartOneLight.Tools.ShowErr(ex, "")
            Return "ERR"
        Finally
            RaiseEvent ShowVipForm("结账", "正在进行【新银联支付】....", "", True)
        End Try
        ' The failure text is shown through the CMB message box and also returned as the result.
        If oYL_Pay_Return.is_Success("PAY") Then
            sError1 = "OK"
        Else
            CMB_Pay.CMB_Tools.showMessage(oYL_Pay_Return.Show_Info(), CMB_Pay.frm_Message.Message_Icon.错误, "系统提示", ContentAlignment.MiddleCenter)
            sError1 = oYL_Pay_Return.Show_Info()
        End If
        Return sError1
    End Function

    ''' <summary>
    ''' Chooses payment or refund by the sign of nXsJe: positive pays, negative refunds the absolute
    ''' amount, and zero does neither and returns an empty string. oCMB_Seek_Return is typed Object,
    ''' so it is cast to CMB_Seek_Return before each call and written back after it.
    ''' </summary>
    Private Function CMB_Pay_GM(ByVal sGmId As String, ByVal nXsJe As Decimal, ByRef sText As String, ByRef oCMB_Seek_Return As Object, ByRef sOld_od As String) As String
        Dim oCMB_Pay As CMB_Pay.CMB_Pay_Class = Nothing
        Dim p_Seek_Return As CMB_Pay.CMB_Seek_Return
        Dim sError1 As String = ""
        '检查该门店是否有招行支付配置
        oCMB_Pay = MakeCMB_Partner_Key()
        ' Nothing from MakeCMB_Partner_Key means the store has no CMB configuration. Blank mid,
        ' aid or privateKeyPem also stops the call before any request is made.
        If oCMB_Pay Is Nothing Then
            Me.ShowFormFix("招行支付", "您所在的门店没有开通【招行支付】功能！！", "", False)
            Return "ERR"
        Else
            If oCMB_Pay.oPay_Para.mid.Trim = "" Or oCMB_Pay.oPay_Para.aid.Trim = "" Or oCMB_Pay.oPay_Para.privateKeyPem.Trim = "" Then
                Me.ShowFormFix("招行支付", "您所在的门店【招行支付】设置有错误,请联系公司!！", "", False)
                Return "ERR"
            End If
        End If
        '招行支付
        If nXsJe > 0 Then
            p_Seek_Return = CType(oCMB_Seek_Return, CMB_Pay.CMB_Seek_Return)
            sError1 = starCMBPay(sGmId, nXsJe, oCMB_Pay, p_Seek_Return, sText, sOld_od)
            oCMB_Seek_Return = p_Seek_Return
            ' A non-OK payment is checked again with Seek_Pay_Err. Its result replaces both the
            ' return text and the return object, so the sale can still end as "OK". The failure
            ' notice appears only when that check also fails.
            If sError1 <> "OK" Then
                sError1 = oCMB_Pay.Seek_Pay_Err("")
                oCMB_Seek_Return = oCMB_Pay.p_Seek_Return
                If sError1 <> "OK" Then
                    Me.ShowFormFix("招行支付", "【招行支付】本次支付失败!", "", False)
                End If
                Return sError1
            End If
        End If
        If nXsJe < 0 Then
            p_Seek_Return = CType(oCMB_Seek_Return, CMB_Pay.CMB_Seek_Return)
            ' The sign is flipped so that start_CMB_Refund always gets a positive amount.
            sError1 = start_CMB_Refund(-nXsJe, oCMB_Pay, p_Seek_Return)
            oCMB_Seek_Return = p_Seek_Return
        End If
        Return sError1
    End Function

    ''' <summary>
    ''' Builds the CMB itemized list from the current sale, capped at the INI line count, with at
    ''' most 50 lines including the summary lines. Unit prices are in cents, and the items are
    ''' compared against the sale total from Hjje rather than against a passed amount.
    ''' </summary>
    Private Function get_CMB_Goods() As CMB_Pay.goods
        Dim goods As New CMB_Pay.goods
        Dim oGood As CMB_Pay.goods_item
        Dim i As Integer = 1
        Dim nMax As Integer = 50
        Dim nSumXj As Decimal = 0
        Dim nSumXj2 As Decimal = 0
        Dim nSL As Decimal = 0
        Dim nHjje As Decimal = 0
        Dim bYh As Boolean = False
        Dim bOther As Boolean = False
        Dim nNumT As Integer = 0
        Dim sTmp As String = ""
        goods.terminalNo = Me.XsUse.Sc & "_" & Me.XsUse.Jqh
        sTmp = Val(RIni(Me.XsUse.Para.WcfParaSetupFile, "招行支付", "电子小票明细个数", "50"))
        ' A cap that is zero, negative or above 50 falls back to 50.
        If sTmp <= 0 Or sTmp > 50 Then sTmp = 50
        nMax = Val(sTmp)
        nHjje = Me.Hjje(HjMode.XS)
        ' nSumXj is the list-price subtotal of all items, the sum of lsj times xssl. nNumT counts
        ' the items.
        For Each oItem As XsItemInfo In Me.XsItems
            nSL = Val(oItem.Xs.xssl.value.ToString)
            nSumXj += Val(oItem.Xs.lsj.value.ToString) * nSL
            nNumT += 1
        Next
        ' The three checks reserve slots in the cap for the summary lines. With a cap of 50, 60
        ' items and a subtotal of 500 against a total of 480, the first check sets nMax to 49 with
        ' an "other" line, the second does not apply, and the third sets nMax to 48 with a
        ' discount line: 48 items plus 2 summary lines makes 50.
        If nNumT > nMax Then
            nMax = nMax - 1
            bOther = True
        End If
        ' With exactly nMax items and a discount, all items no longer fit beside the discount
        ' line. With 50 items this gives 48 items, an "other" line holding the last two, and the
        ' discount line.
        If nNumT = nMax And nSumXj <> nHjje Then
            nMax = nMax - 1
            bOther = True
        End If
        If nSumXj <> nHjje Then
            bYh = True
            nMax = nMax - 1
        End If
        i = 1
        nSumXj2 = 0
        ' Sums lsj times xssl over the first nMax items only, or over every item if there are
        ' fewer. These are exactly the items listed below, so nSumXj minus nSumXj2 is the value
        ' left out.
        For Each oItem As XsItemInfo In Me.XsItems
            nSL = Val(oItem.Xs.xssl.value.ToString)
            nSumXj2 += Val(oItem.Xs.lsj.value.ToString) * nSL
            If i >= nMax Then Exit For
            i = i + 1
        Next
        i = 1
        For Each oItem As XsItemInfo In Me.XsItems
            If i <= nMax Then
                oGood = New CMB_Pay.goods_item
                ' The barcode tm is used as product id unless it is blank or one of the
                ' placeholder marks; in that case the item number spno is used.
                If oItem.Xs.tm.value.ToString.Trim = "" Or oItem.Xs.tm.value.ToString.Trim = "-" Or oItem.Xs.tm.value.ToString.Trim = "无" Or oItem.Xs.tm.value.ToString.Trim = "(无)" Then
                    oGood.productId = oItem.Xs.spno.value
                Else
                    oGood.productId = oItem.Xs.tm.value
                End If
                oGood.productName = oItem.Xs.longmc.value
                oGood.productName = replaceWeb(oGood.productName)    '显示昵称中继父service不能存在的字符
                ' Unit price in cents. The quantity is taken as it stands, so a fractional
                ' quantity below 1 is dropped by the cleanup loop at the end.
                oGood.productAmt = Val(oItem.Xs.lsj.value.ToString) * 100
                nSL = Val(oItem.Xs.xssl.value.ToString)
                oGood.quantity = nSL
                ' Items with a non-zero zkje get the "(促)" suffix on their name.
                If oItem.Xs.zkje.value <> 0 Then
                    oGood.productName += "(促)"
                End If
                i = i + 1
                goods.detail.Add(oGood)
            End If
            If i > nMax Then Exit For
        Next
        If bOther Then
            oGood = New CMB_Pay.goods_item
            oGood.productId = "________"
            oGood.productName = "其他商品"
            ' Carries the omitted items' value as one line. With a subtotal of 500, of which the
            ' listed items make 460, the amount is 4000.
            oGood.productAmt = CStr((nSumXj - nSumXj2) * 100)
            oGood.quantity = 1
            goods.detail.Add(oGood)
        End If
        If bYh Then
            oGood = New CMB_Pay.goods_item
            ' The difference between the sale total and the list subtotal appears only in the
            ' name, while the amount is 0. A total of 480 against 500 gives "已优惠:-2000".
            oGood.productName = "已优惠:" & CStr((nHjje - nSumXj) * 100)
            oGood.productAmt = 0
            oGood.quantity = 1
            goods.detail.Add(oGood)
        End If
        '消除金额(1.从后往前统计，已优惠清为0。2.发现中间某个商品为0时，从这个开始往后删除。进行循环，直到删除数量为0时)
        Dim j As Integer = 1
        For j = goods.detail.Count - 1 To 0 Step -1 '正序删除时，会多删除一个，正序每删除一个自动上移一条记录
            Dim del_goods = goods.detail(j)
            ' Lines with quantity 1 or more get their amount and quantity floored to whole
            ' numbers, so a quantity of 2.5 becomes 2 and an amount of 1299.9 becomes 1299. Lines
            ' with a smaller quantity are removed.
            If Val(del_goods.quantity) >= 1 Then
                del_goods.productAmt = Int(Val(del_goods.productAmt))
                del_goods.quantity = Int(Val(del_goods.quantity))
            Else
                goods.detail.Remove(del_goods)
            End If
        Next

        Return goods
    End Function


    ''' <summary>
    ''' Builds the YL goods list with the same slot reservation as get_CMB_Goods. Here the total
    ''' comes from nJe in cents, so 48000 becomes 480.
    ''' </summary>
    Private Function get_Yl_Goods(ByVal nJe As Int32) As List(Of YLPay.YL_Pay_Goods)
        Dim Goods As New List(Of YLPay.YL_Pay_Goods)
        Dim ylGood As YLPay.YL_Pay_Goods
        Dim i As Integer = 1
        Dim nMax As Integer = 50
        Dim nSumXj As Decimal = 0
        Dim nSumXj2 As Decimal = 0
        Dim nSL As Decimal = 0
        Dim nHjje As Decimal = 0
        Dim bYh As Boolean = False
        Dim bOther As Boolean = False
        Dim nNumT As Integer = 0
        Dim sTmp As String = ""
        sTmp = Val(RIni(Me.XsUse.Para.WcfParaSetupFile, "新版银联支付", "电子小票明细个数", "50"))
        If sTmp <= 0 Or sTmp > 50 Then sTmp = 50
        nMax = Val(sTmp)
        nHjje = nJe / 100
        For Each oItem As XsItemInfo In Me.XsItems
            nSL = Val(oItem.Xs.xssl.value.ToString)
            nSumXj += Val(oItem.Xs.lsj.value.ToString) * nSL
            nNumT += 1
        Next
        '超过商品上线
        If nNumT > nMax Then
            nMax = nMax - 1
            bOther = True
        End If
        '商品超过数量  并且没有“其他商品小计”
        If nNumT = nMax And nSumXj <> nHjje Then
            nMax = nMax - 1
            bOther = True
        End If
        '商品小计<>实收金额，有优惠、抹零、广告、代金券、赠币
        If nSumXj <> nHjje Then
            bYh = True
            nMax = nMax - 1
        End If

        '获取合计
        i = 1
        nSumXj2 = 0
        For Each oItem As XsItemInfo In Me.XsItems
            nSL = Val(oItem.Xs.xssl.value.ToString)
            nSumXj2 += Val(oItem.Xs.lsj.value.ToString) * nSL
            If i >= nMax Then Exit For
            i = i + 1
        Next

        i = 1
        For Each oItem As XsItemInfo In Me.XsItems
            If i <= nMax Then
                ylGood = New YLPay.YL_Pay_Goods
                If oItem.Xs.tm.value.ToString.Trim = "" Or oItem.Xs.tm.value.ToString.Trim = "-" Or oItem.Xs.tm.value.ToString.Trim = "无" Or oItem.Xs.tm.value.ToString.Trim = "(无)" Then
                    ylGood.goodsId = oItem.Xs.spno.value
                Else
                    ylGood.goodsId = oItem.Xs.tm.value
                End If
                ylGood.goodsName = oItem.Xs.longmc.value
                ylGood.price = Val(oItem.Xs.lsj.value.ToString) * 100
                nSL = Val(oItem.Xs.xssl.value.ToString)
                ' Quantities below 1, fractional or negative, are raised to 1. Item lines
                ' therefore always pass the cleanup loop, but price times quantity no longer
                ' matches the sold amount for those items.
                If nSL < 1 Then nSL = 1
                ylGood.quantity = nSL
                If oItem.Xs.zkje.value <> 0 Then
                    ylGood.goodsName += "(促)"
                End If
                i = i + 1
                Goods.Add(ylGood)
            End If
            If i > nMax Then
                Exit For
            End If
        Next
        If bOther Then
            ylGood = New YLPay.YL_Pay_Goods
            ylGood.goodsId = "________"
            ylGood.goodsName = "其他商品"
            ylGood.price = (nSumXj - nSumXj2) * 100
            ylGood.quantity = 1
            Goods.Add(ylGood)
        End If
        '增加优惠价格
        If bYh Then
            ylGood = New YLPay.YL_Pay_Goods
            ' The fixed id "discount" marks the summary line that carries the price difference in
            ' its name.
            ylGood.goodsId = "discount"
            ylGood.goodsName = "已优惠:" & CStr((nHjje - nSumXj) * 100)
            ylGood.price = 0
            ylGood.quantity = 1
            Goods.Add(ylGood)
        End If
        '消除金额(1.从后往前统计，已优惠清为0。2.发现中间某个商品为0时，从这个开始往后删除。进行循环，直到删除数量为0时)
        Dim j As Integer = 0
        For j = Goods.Count - 1 To 0 Step -1 '正序删除时，会多删除一个，正序每删除一个自动上移一条记录
            Dim del_goods = Goods(j)
            If Val(del_goods.quantity) >= 1 Then
                del_goods.price = Int(Val(del_goods.price))
                del_goods.quantity = Int(Val(del_goods.quantity))
            Else
                Goods.Remove(del_goods)
            End If
        Next

        Return Goods
    End Function

    ''' <summary>
    ''' Builds the TonLink goods list with the same reservation rules as get_Yl_Goods. cost_price
    ''' carries the whole amount in cents, and names pass through replaceWeb.
    ''' </summary>
    Private Function get_TL_Goods(ByVal nJe As Int32) As TonLinkPay.TonLink_Goods
        Dim Goods As New TonLinkPay.TonLink_Goods
        Dim ylGood As TonLinkPay.TonLink_Goods_Item
        Dim i As Integer = 1
        Dim nMax As Integer = 50
        Dim nSumXj As Decimal = 0
        Dim nSumXj2 As Decimal = 0
        Dim nSL As Decimal = 0
        Dim nHjje As Decimal = 0
        Dim bYh As Boolean = False
        Dim bOther As Boolean = False
        Dim nNumT As Integer = 0
        Dim sTmp As String = ""
        Goods.cost_price = nJe
        sTmp = Val(RIni(Me.XsUse.Para.WcfParaSetupFile, "通联支付", "电子小票明细个数", "50"))
        If sTmp <= 0 Or sTmp > 50 Then sTmp = 50
        nMax = Val(sTmp)
        nHjje = nJe / 100
        For Each oItem As XsItemInfo In Me.XsItems
            nSL = Val(oItem.Xs.xssl.value.ToString)
            nSumXj += Val(oItem.Xs.lsj.value.ToString) * nSL
            nNumT += 1
        Next
        '超过商品上线
        If nNumT > nMax Then
            nMax = nMax - 1
            bOther = True
        End If
        '商品超过数量  并且没有“其他商品小计”
        If nNumT = nMax And nSumXj <> nHjje Then
            nMax = nMax - 1
            bOther = True
        End If
        '商品小计<>实收金额，有优惠、抹零、广告、代金券、赠币
        If nSumXj <> nHjje Then
            bYh = True
            nMax = nMax - 1
        End If

        '获取合计
        i = 1
        nSumXj2 = 0
        For Each oItem As XsItemInfo In Me.XsItems
            nSL = Val(oItem.Xs.xssl.value.ToString)
            nSumXj2 += Val(oItem.Xs.lsj.value.ToString) * nSL
            If i >= nMax Then Exit For
            i = i + 1
        Next

        i = 1
        For Each oItem As XsItemInfo In Me.XsItems
            If i <= nMax Then
                ylGood = New TonLinkPay.TonLink_Goods_Item
                If oItem.Xs.tm.value.ToString.Trim = "" Or oItem.Xs.tm.value.ToString.Trim = "-" Or oItem.Xs.tm.value.ToString.Trim = "无" Or oItem.Xs.tm.value.ToString.Trim = "(无)" Then
                    ylGood.goods_id = oItem.Xs.spno.value
                Else
                    ylGood.goods_id = oItem.Xs.tm.value
                End If
                ylGood.goods_name = oItem.Xs.longmc.value
                ylGood.goods_name = replaceWeb(ylGood.goods_name)                          '显示昵称中继父service不能存在的字符
                ylGood.price = Val(oItem.Xs.lsj.value.ToString) * 100
                nSL = Val(oItem.Xs.xssl.value.ToString)
                ' As in get_Yl_Goods, quantities below 1 become 1, so no item line is removed at
                ' the end.
                If nSL < 1 Then nSL = 1
                ylGood.quantity = nSL
                If oItem.Xs.zkje.value <> 0 Then
                    ylGood.goods_name += "(促)"
                End If
                i = i + 1
                Goods.goods_detail.Add(ylGood)
            End If
            If i > nMax Then
                Exit For
            End If
        Next
        If bOther Then
            ylGood = New TonLinkPay.TonLink_Goods_Item
            ylGood.goods_id = "________"
            ylGood.goods_name = "其他商品"
            ylGood.price = (nSumXj - nSumXj2) * 100
            ylGood.quantity = 1
            Goods.goods_detail.Add(ylGood)
        End If
        '增加优惠价格
        If bYh Then
            ylGood = New TonLinkPay.TonLink_Goods_Item
            ylGood.goods_id = "discount"
            ylGood.goods_name = "已优惠:" & CStr((nHjje - nSumXj) * 100)
            ylGood.price = 0
            ylGood.quantity = 1
            Goods.goods_detail.Add(ylGood)
        End If
        '消除金额(1.从后往前统计，已优惠清为0。2.发现中间某个商品为0时，从这个开始往后删除。进行循环，直到删除数量为0时)
        Dim j As Integer = 0
        For j = Goods.goods_detail.Count - 1 To 0 Step -1 '正序删除时，会多删除一个，正序每删除一个自动上移一条记录
            Dim del_goods = Goods.goods_detail(j)
            If Val(del_goods.quantity) >= 1 Then
                del_goods.price = Int(Val(del_goods.price))
                del_goods.quantity = Int(Val(del_goods.quantity))
            Else
                Goods.goods_detail.Remove(del_goods)
            End If
        Next

        Return Goods
    End Function

    ''' <summary>
    ''' Sends a CMB scan-code payment. The goods list is built from the current sale, while the
    ''' amount sent is the floored cent value of nXsJe as a string. Returns "OK", "ERR" if the call
    ''' throws, or the response code and message.
    ''' </summary>
    Private Function starCMBPay(ByVal sGmId As String, ByVal nXsJe As Decimal, ByVal oCmb As CMB_Pay.CMB_Pay_Class, ByRef oCMB_Seek_Return As CMB_Pay.CMB_Seek_Return, ByVal sInfo As String, ByRef sOld_od As String) As String
        Dim goods As New CMB_Pay.goods
        Dim sError1 As String = "ERR"
        Dim sText1 As String = ""
        Dim oResult As String = ""
        '获取商品
        goods = get_CMB_Goods()
        oCmb.oPay_Para.strNo = Me.XsUse.Sc
        oCmb.oPay_Para.skj = Me.XsUse.Jqh
        oCmb.oPay_Para.tagCode = sGmId
        oCmb.oPay_Para.amount = Int(nXsJe * 100).ToString
        RaiseEvent ShowVipForm("结账", "正在进行【招行结账】....", "", False)
        Try
            ' The outcome is read from oCmb.p_Seek_Return after the call, not from a return value,
            ' so this read must follow CMB_Pay.
            oCmb.CMB_Pay(goods, sGmId.Trim)
            oCMB_Seek_Return = oCmb.p_Seek_Return
        Catch ex As Exception
            SmartOneLight.Tools.ShowErr(ex, "")
            Return "ERR"
        Finally
            ' Finally raises the closing event even after an exception, but with a different
            ' message text from the opening one.
            RaiseEvent ShowVipForm("结账", "正在进行微信结账....", "", True)

        End Try
        If oCMB_Seek_Return.is_Success() Then
            sError1 = "OK"
        Else
            CMB_Pay.CMB_Tools.showMessage(oCMB_Seek_Return.respCode & " " & oCMB_Seek_Return.respMsg, CMB_Pay.frm_Message.Message_Icon.错误, "系统提示", ContentAlignment.MiddleCenter)
            sError1 = oCMB_Seek_Return.respCode & " " & oCMB_Seek_Return.respMsg
        End If
        Return sError1
    End Function

    ''' <summary>
    ''' Refunds a positive amount through CMB. Only store, operator and refund amount are set here;
    ''' any other refund field keeps whatever oCMB.oPay_Para already holds.
    ''' </summary>
    Private Function start_CMB_Refund(ByVal nXsJe As Decimal, ByVal oCMB As CMB_Pay.CMB_Pay_Class, ByRef oPay_Seek_Return As CMB_Pay.CMB_Seek_Return) As String
        '退货

        Dim sError1 As String = "ERR"
        Dim sText1 As String = ""
        oCMB.oPay_Para.strNo = Me.XsUse.Sc
        oCMB.oPay_Para.skj = Me.XsUse.Jqh
        oCMB.oPay_Para.refundAmt = Int(nXsJe * 100)

        Dim sId As String = ""
        RaiseEvent ShowVipForm("结账", "正在进行【招行退款】....", "", False)
        ' The result is available only through oCMB.p_Seek_Return once CMB_Refund returns.
        oCMB.CMB_Refund()
        RaiseEvent ShowVipForm("结账", "正在进行【招行退款】....", "", True)
        oPay_Seek_Return = oCMB.p_Seek_Return
        If oPay_Seek_Return.is_Success() Then
            Return "OK"
        Else
            ' The cashier sees err_msg(), while the caller gets the response code and message, so
            ' the shown text and the returned text can differ.
            sError1 = oPay_Seek_Return.err_msg()
            CMB_Pay.CMB_Tools.showMessage(sError1, CMB_Pay.frm_Message.Message_Icon.警告, "系统提示", ContentAlignment.MiddleCenter)
            Return oPay_Seek_Return.respCode & " " & oPay_Seek_Return.respMsg
        End If

    End Function

End Class
