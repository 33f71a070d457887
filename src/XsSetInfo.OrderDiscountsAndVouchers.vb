Imports System.Xml.Serialization
Imports smartOneLight
Imports ProcInfoClass
Imports MicrocodeShared
Imports WeiXinPayClass
Imports seaPosTableInfo

Partial Public Class XsSetInfo
    Implements IDisposable




    ''' <summary>
    ''' Returns True as soon as a payment line's VIP card id and the type of that VIP's first
    ''' Yw_lists entry both match, ignoring case; payment lines with no VIP are skipped, and a
    ''' VIP with an empty Yw_lists would fail on index 0.
    ''' </summary>
    Private Function VipInXsfk(ByVal sCardId As String, ByVal sType As String) As Boolean

        For Each MyXsfk As XsfkItemInfo In XsFkItems
            If MyXsfk.Vip Is Nothing Then Continue For


            If UCase(MyXsfk.Vip.Card.id.value) = UCase(sCardId) And UCase(MyXsfk.Vip.Yw_lists(0).type.value) = UCase(sType) Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' 获取同厂家的结真金额合计
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getTcJe(ByVal sYwListId As String, ByVal Tcid As String) As Decimal

        ' Adds up xsje over items whose NowLyclass matches both YwListId and TcId; items with
        ' no NowLyclass are skipped, so the result is 0 when nothing matches.
        getTcJe = 0

        For Each ms As XsItemInfo In XsItems

            If Not ms.NowLyclass Is Nothing Then
                If ms.NowLyclass.YwListId = sYwListId And ms.NowLyclass.TcId = Tcid Then
                    getTcJe += ms.Xs.xsje.value
                End If
            End If
        Next


    End Function

    ''' <summary>
    ''' 取消最后1项总状态控制
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveXjZk()
        ' With no whole-receipt discounts left, only a message is shown and no change events
        ' are raised.
        If XjZkItems.Count <= 0 Then
            XsUse.DisplayText = "没有可取消的总状态!!"
            Exit Sub
        End If


        ' The outer BeginChange/EndChange pair wraps the inner XjZk pair; AddXjZk uses the
        ' same order.
        Me.BeginChange("CHANGE")
        Me.XjZkBeginChange()

        Dim iDelete As XjZkItemInfo = XjZkItems(XjZkItems.Count - 1)
        ' The event is raised before the entry leaves XjZkItems, so handlers still see it in
        ' the list; only the most recently added discount can be removed this way.
        RaiseEvent EXjZkBeginDeleteed(iDelete, "DELETE")

        XjZkItems.Remove(iDelete)

        Me.XjZkEndChange("DELETED", iDelete)

        Me.EndChange("CHANGE")

    End Sub

    ''' <summary>
    ''' 小计去零
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub XjQl()
        ' Needs no typed value; the rounding mode comes from the setup file in AddXjZk, and
        ' dIsOnly=True means a second press updates the existing entry instead of adding
        ' another.
        If NoXs() Then Exit Sub

        AddXjZk(XsItemState.XJQL, "", "", True)
    End Sub

    ''' <summary>
    ''' 小计金额折扣
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub XJJEZK()

        Dim sValue As String = ""

        If NoXs() Then Exit Sub

        ' The typed text is read and then cleared before it is validated, so bad input has to
        ' be typed again.
        If XsUse.Text.Trim = "" Then XsUse.DisplayText = "请输入需要优惠的金额!" : Exit Sub


        sValue = XsUse.Text

        XsUse.Text = ""

        If Not IsNumeric(sValue) Then XsUse.DisplayText = "您输入的信息不是有效的数字->" & sValue : Exit Sub

        ' The limit is checked against Hjje(HjMode.XS) using the signed input value. A typed
        ' "-5" passes and stays -5.
        If Val(sValue) = 0 Then
            XsUse.DisplayText = "优惠为0"
            Exit Sub
        ElseIf Val(sValue) > Hjje(HjMode.XS) Then
            XsUse.DisplayText = "优惠金额超出销售金额->" & sValue
            Exit Sub
        End If


        Dim sRate As Decimal = 0

        sRate = Val(sValue)

        ' Only a leading "+" keeps the amount positive: "5" becomes -5 and "+5" stays 5.
        ' SetXjzkValue adds this stored value unchanged to the running discount.
        If Mid(sValue, 1, 1) <> "+" Then
            If sRate > 0 Then sRate = 0 - sRate
        End If


        AddXjZk(XsItemState.XJJEZK, "", sRate, True)

    End Sub

    ''' <summary>
    ''' 小计百分比折扣
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub XjBfbZk()

        Dim sValue As String = ""

        If NoXs() Then Exit Sub


        If XsUse.Text.Trim = "" Then XsUse.DisplayText = "请输入需要优惠的折扣率!" : Exit Sub

        sValue = XsUse.Text

        XsUse.Text = ""


        If Not IsNumeric(sValue) Then XsUse.DisplayText = "您输入的信息不是有效的数字->" & sValue : Exit Sub

        If Val(sValue) = 0 Then
            XsUse.DisplayText = "【0】无效优惠"
            Exit Sub
        End If


        Dim sRate As Decimal = 0

        sRate = Val(sValue)

        ' The sign is dropped here, so "-90" and "90" both become a rate of 90 (pay 90%).
        If sRate < 0 Then sRate = 0 - sRate

        '对折扣额度进行限制
        If Math.Abs(sRate) <= 0 Or Math.Abs(sRate) > 100 Then
            XsUse.Text = ""
            XsUse.DisplayText = "折扣额度超过界限[应在0-100之间]"
            Exit Sub
        End If

        ' The first character of the raw input is passed as the sign: "+90" gives "加", while
        ' "90" passes "9" and so gives "减".
        AddXjZk(XsItemState.XJBFBZK, Mid(sValue, 1, 1), sRate, True)


    End Sub

    ''' <summary>
    ''' 将小计状态加入
    ''' </summary>
    ''' <param name="oXsInfo"></param>
    ''' <remarks></remarks>
    Public Sub SetXjInfo(ByRef oXsInfo As xsInfo, Optional ByVal dChangeXjOk As Boolean = True)

        ' Adding or changing a discount resets XjOk unless the caller passes False.
        If dChangeXjOk Then Me.XjOk = False

        oXsInfo.bz.value = "XJZK"
        ' ym and yy are the first six and first four characters of Ny once its dashes are
        ' removed.
        oXsInfo.ym.value = Mid(Replace(XsUse.Ny, "-", ""), 1, 6)
        oXsInfo.yy.value = Mid(Replace(XsUse.Ny, "-", ""), 1, 4)
        oXsInfo.ny.value = XsUse.Ny
        oXsInfo.jqh.value = XsUse.Para.Skjno.Value '收款机号
        oXsInfo.sky.value = XsUse.NowKey.SkyId
        oXsInfo.lsh.value = XsUse.Lsh
        oXsInfo.sc.value = XsUse.Para.Scno.Value
        oXsInfo.ctime.value = Format(Date.Now, "HH:mm:ss")


        oXsInfo.fph.value = XsUse.FpNow

        ' Each discount row gets its own unique id even when the other fields match another
        ' row.
        oXsInfo.onlyid.value = MicrocodeStrIoClass.GetS.GetUniqueId()
    End Sub

    ''' <summary>
    ''' 整单打折控制
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddXjZk(ByVal sZkId As XsItemState, ByVal sFh As String, ByVal nValue As String, ByVal dIsOnly As Boolean)

        ' check_Zk_Can_Use can veto the discount before any change event is raised.
        If Not check_Zk_Can_Use(sZkId.ToString, nValue, sFh, NowXs) Then Exit Sub

        Dim strsfh As String = IIf(sFh = "+", "加", "减")


        Me.BeginChange("CHANGE")
        Me.XjZkBeginChange()

        ' With dIsOnly, discounts are matched by spno (the XsItemState name), so there is at
        ' most one of each kind. An existing one has xsdj overwritten and its amount cleared, so
        ' SetXjzkValue works it out again, and raises "CHG"; its longmc and dw keep their old
        ' values, and the change ends with new totals.
        If dIsOnly = True Then
            '寻求是否已经存在相关折扣.
            For Each MyXjZkItem As XjZkItemInfo In XjZkItems
                If UCase(MyXjZkItem.XjZk.spno.value) = UCase(sZkId.ToString) Then
                    MyXjZkItem.XjZk.xsdj.value = Val(nValue)
                    MyXjZkItem.XjZk.zkje.value = 0
                    XjZkEndChange("CHG", MyXjZkItem)
                    Me.EndChange("CHANGE")
                    Exit Sub
                End If
            Next

        End If
        ' A new discount is always added at the end of XjZkItems, and that order sets how
        ' SetXjzkValue chains the amounts.
        Dim iXjZkItem As New XjZkItemInfo()
        SetXjInfo(iXjZkItem.XjZk)
        iXjZkItem.XjZk.spno.value = sZkId.ToString

        Select Case sZkId
            Case XsItemState.XJBFBZK '小计折扣
                iXjZkItem.XjZk.mc.value = "小计折扣"
                iXjZkItem.XjZk.longmc.value = "小计折扣" & strsfh & "(" & nValue.ToString() & ")"
                iXjZkItem.XjZk.xsdj.value = Val(nValue)
                iXjZkItem.XjZk.dw.value = strsfh
            Case XsItemState.XJQL
                iXjZkItem.XjZk.longmc.value = "小计去零"
                ' The rounding mode is read from the autoQl section of the setup file, with
                ' "去分" as the default. It is stored in spgg for display, while SetXjzkValue
                ' reads the file again when it calculates.
                Dim sAutoZlmode As String = MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, "autoQl", "autoQl_Mode", "去分")
                iXjZkItem.XjZk.spgg.value = sAutoZlmode
                iXjZkItem.XjZk.mc.value = "(" & sAutoZlmode & ")"
            Case XsItemState.XJJEZK
                iXjZkItem.XjZk.mc.value = "小计金额折扣"
                iXjZkItem.XjZk.longmc.value = "小计金额折扣" & strsfh & "(" & nValue.ToString() & ")"
                iXjZkItem.XjZk.xsdj.value = Val(nValue)
                iXjZkItem.XjZk.dw.value = strsfh

        End Select
        XjZkItems.Add(iXjZkItem)
        XjZkEndChange("ADD", iXjZkItem)
        Me.EndChange("CHANGE")


    End Sub

    ''' <summary>
    ''' 设置折扣价
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetXjzkValue()

        ' yYjzk is the running total of earlier discounts (negative for reductions), so each
        ' discount is worked out on the subtotal left after the ones before it in the list.
        Dim yYjzk As Decimal = 0
        Dim nowZkje As Decimal = 0

        For Each MyXjZk As XjZkItemInfo In XjZkItems
            ' spno must hold an XsItemState member name, or Enum.Parse throws.
            Select Case [Enum].Parse(GetType(XsItemState), MyXjZk.XjZk.spno.value)
                Case XsItemState.XJBFBZK
                    '百分比折扣  计算方式  1.看是否有设置折扣金额.如果有将使用折扣金额计算=>上次已经累计计算的折扣
                    If Val(MyXjZk.XjZk.zkje.value.ToString()) <> 0 Then
                        yYjzk += CDec(MyXjZk.XjZk.zkje.value)
                        Continue For
                    End If

                    Dim bfb As Decimal = Val(MyXjZk.XjZk.xsdj.value)
                    '折扣率
                    Dim ff As String = MyXjZk.XjZk.dw.value

                    ' The amount is the part not paid. For a base of 200 and a rate of 90:
                    ' 200*(1-0.9)=20, stored as -20 unless the sign is "加".
                    nowZkje = (Me.Hjje(XsSetInfo.HjMode.OLDXSHJ) + yYjzk) * (1 - bfb / 100)
                    nowZkje = Math.Round(nowZkje, 2, MidpointRounding.AwayFromZero)
                    If ff <> "加" Then
                        If nowZkje > 0 Then nowZkje = 0 - nowZkje
                    End If

                    MyXjZk.XjZk.zkje.value = nowZkje
                    MyXjZk.XjZk.xsje.value = nowZkje
                    yYjzk += nowZkje

                Case XsItemState.XJQL
                    '小计去零
                    Dim sAutoQlMode As String = MicrocodeStrIoClass.GetS.RIni(XsUse.Para.WcfParaSetupFile, "autoQl", "autoQl_Mode", "去分")
                    ' Rounds to one decimal place and stores the difference. For 12.37: 12.4,
                    ' so the amount is 0-(12.37-12.4)=+0.03, which can raise the total.
                    If UCase(sAutoQlMode) = "四舍五入" Then
                        Dim oM As Decimal = 0
                        Dim tHjje As Decimal = Me.Hjje(XsSetInfo.HjMode.OLDXSHJ) + yYjzk
                        oM = tHjje
                        oM = Math.Round(oM, 1, MidpointRounding.AwayFromZero) '四舍五入
                        nowZkje = 0 - (tHjje - oM)
                        MyXjZk.XjZk.zkje.value = nowZkje
                        MyXjZk.XjZk.xsje.value = nowZkje
                        yYjzk += nowZkje
                    Else
                        Dim oVol As Decimal = 0
                        oVol = Me.Hjje(XsSetInfo.HjMode.OLDXSHJ) + yYjzk
                        oVol = Math.Round(oVol, 2, MidpointRounding.AwayFromZero)
                        ' Otherwise the second decimal is truncated. For 12.37:
                        ' Fix(123.7)/10=12.3, so the amount is 12.3-12.37=-0.07.
                        nowZkje = (Fix(oVol * 10) / 10) - oVol
                        MyXjZk.XjZk.zkje.value = nowZkje
                        MyXjZk.XjZk.xsje.value = nowZkje
                        yYjzk += nowZkje
                    End If
                Case XsItemState.XJJEZK
                    Dim bfb As Decimal = Val(MyXjZk.XjZk.xsdj.value)
                    Dim ff As String = MyXjZk.XjZk.dw.value

                    ' A fixed amount is used as stored; its sign was already set in XJJEZK.
                    nowZkje = bfb
                    MyXjZk.XjZk.zkje.value = nowZkje
                    MyXjZk.XjZk.xsje.value = nowZkje
                    yYjzk += nowZkje

                Case XsItemState.GloBalSale
                    ' Only GloBalSale entries whose spgg is "折扣" are calculated; other
                    ' GloBalSale entries keep whatever zkje they had.
                    If MyXjZk.XjZk.spgg.value = "折扣" Then
                        Dim dcsm1 As String = MyXjZk.XjZk.dcsm1.value '标识计算方式

                        Dim bfb As Decimal = Val(MyXjZk.XjZk.xsdj.value)

                        Dim tZnYje As Decimal = 0

                        ' A "自定义组" base leaves out earlier discounts, while other bases
                        ' include yYjzk. When dcsm1 is "N" the receipt total is the base;
                        ' otherwise the stored dcje1 is used.
                        If MyXjZk.XjZk.zksm.value = "自定义组" Then
                            If dcsm1 = "N" Then
                                tZnYje = Me.Hjje(XsSetInfo.HjMode.OLDXSHJ)
                            Else
                                tZnYje = MyXjZk.XjZk.dcje1.value

                            End If
                        Else
                            If dcsm1 = "N" Then
                                tZnYje = Me.Hjje(XsSetInfo.HjMode.OLDXSHJ) + yYjzk
                            Else
                                tZnYje = MyXjZk.XjZk.dcje1.value + yYjzk
                            End If
                        End If
                        '折扣率
                        Dim ff As String = MyXjZk.XjZk.dw.value

                        ' Example: a base of 123.45 at a rate of 88 gives 14.814, rounded to
                        ' 14.81, cut to 14.8 when the cash rule applies, and stored as -14.8.
                        nowZkje = (tZnYje) * (1 - bfb / 100)
                        nowZkje = Math.Round(nowZkje, 2, MidpointRounding.AwayFromZero)
                        ' A "支付方式" rule truncates only when its longmc contains "现金结账". Any
                        ' other rule truncates when the current mode or an existing payment
                        ' line is "XJJZ".
                        If MyXjZk.XjZk.zksm.value = "支付方式" Then
                            If UCase(MyXjZk.XjZk.longmc.value.ToString()).Contains("现金结账") Then  '去分
                                nowZkje = (Fix(nowZkje * 10) / 10)
                            End If
                        Else
                            '如果是现金.去分
                            If P_NowJzMode = "XJJZ" Or check_FKFS_In("XJJZ") Then  '去分
                                nowZkje = (Fix(nowZkje * 10) / 10)
                            End If

                        End If

                        If ff <> "加" Then
                            If nowZkje > 0 Then nowZkje = 0 - nowZkje
                        End If

                        MyXjZk.XjZk.zkje.value = nowZkje
                        MyXjZk.XjZk.xsje.value = nowZkje

                        yYjzk += nowZkje

                    End If


            End Select
            ' ReJsXjzk runs after every entry inside the loop, not once at the end.
            ReJsXjzk()

        Next

    End Sub


    ''' <summary>
    ''' Compares the payment id of each payment line with sId, ignoring case.
    ''' </summary>
    Private Function check_FKFS_In(ByVal sId As String) As Boolean
        For Each MyFk As XsfkItemInfo In XsFkItems
            If UCase(MyFk.Xsfk.fkid.value) = UCase(sId) Then Return True
        Next

        Return False


    End Function
    ''' <summary>
    ''' Both raise events with no arguments; showing or hiding is left to whoever handles them.
    ''' </summary>
    Private Sub ShowXjzk()

        RaiseEvent EShowXjZk()

    End Sub
    Private Sub HideXjzk()
        RaiseEvent EHideXjZk()
    End Sub


    ''' <summary>
    ''' Hands the voucher display controls to Vou_Item.
    ''' </summary>
    Public Sub set_Vou_Control(ByVal oPic As PictureBox, ByVal oLab As Label)
        Me.Vou_Item.control_pic = oPic
        Me.Vou_Item.control_lab = oLab
    End Sub


    ''' <summary>
    ''' Opens the code dialog modally in Scan mode; the dialog may change Scan_mode, which is
    ''' read back afterwards. An empty code returns the "not scanned" message. In Scan mode a
    ''' code with no ":" goes to VipSubJfdh_Dj, one with ":" goes to vouchers_get, and any other
    ''' mode goes to vouchers_Canc; the message string is returned.
    ''' </summary>
    Public Function VOU_Get()
        Dim sInput As String = ""

        Dim dFormMode As frm_Get_VOU_Id.Get_Vou_Mode


        Dim frm_Get As New frm_Get_VOU_Id
        frm_Get.Para = Me.XsUse.Para
        frm_Get.Scan_mode = frm_Get_VOU_Id.Get_Vou_Mode.Scan

        frm_Get.ShowDialog()
        dFormMode = frm_Get.Scan_mode

        If frm_Get.sDynamic_Id = "" Then
            Me.XsUse.DisplayText = "没有扫描【活动码】或者用户撤销"
            Return Me.XsUse.DisplayText
        Else

            dFormMode = frm_Get.Scan_mode
            sInput = frm_Get.sDynamic_Id

            Dim sMsg As String = ""

            If dFormMode = frm_Get_VOU_Id.Get_Vou_Mode.Scan Then
                If sInput.Contains(":") = False Then
                    '说明是会员代金券..直接等调用.
                    sMsg = VipSubJfdh_Dj(sInput)
                    Return sMsg
                End If
            End If


            If dFormMode = frm_Get_VOU_Id.Get_Vou_Mode.Scan Then
                sMsg = vouchers_get(sInput)
            Else
                sMsg = vouchers_Canc(sInput)
            End If

            Return sMsg
        End If


    End Function

    Public Function check_Vou_have() As Boolean

        For Each MyFk As XsfkItemInfo In XsFkItems
            ' Voucher payment lines are the ones whose payment id starts with "V:" (either
            ' case); vouchers_Pay_PL uses the same test.
            If Mid(UCase(MyFk.Xsfk.fkid.value), 1, 2) = "V:" Then Return True
        Next

        Return False

    End Function


    ''' <summary>
    ''' 批量进行活动支付
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function vouchers_Pay_PL() As String

        ' With no voucher payment lines there is nothing to send, and "OK:" is returned so
        ' callers treat it as success.
        If Not check_Vou_have() Then Return "OK:"

        Dim sMsg As String = ""
        Dim sPar As String = ""
        Dim oZfry As Byte()
        Dim sPost As String
        '前只小票销售金额
        Dim dQz_xse As Decimal = 0
        Dim sum_yhje As Decimal = 0
        Dim onw_paymoney As Decimal = 0
        Dim count_item As Decimal = 0
        Dim count_vou As Decimal = 0
        Dim vou_ms As String = ""
        Dim xs_info As String

        dQz_xse = Me.Hjje(XsSetInfo.HjMode.XS)

        ' The item-count helper is called once, and its count goes into the description and
        ' the {sp_count} field.
        count_item = get_XsItem_3Pay_Items_Count() '获取小票有几种商品.最后去调用次方法获取.

        '获取小票里面的描述信息.如果有商品.增加 X 种商品描述.
        For Each MyXs As XsItemInfo In XsItems
            ' The description is built from the first item's longmc only, followed by the
            ' count and "种商品"; it stays empty when there are no items.
            vou_ms = MyXs.Xs.longmc.value + count_item.ToString() + "种商品"
            Exit For
        Next

        For Each MyFk As XsfkItemInfo In XsFkItems
            If Mid(UCase(MyFk.Xsfk.fkid.value), 1, 2) = "V:" Then

                '传送过去的金额仅仅为他们的充个人账户的金额.
                '代金券ID:代金券名称:代金券金额:代金券唯一编号,
                xs_info = MyFk.Xsfk.fkxx.value + ":" + MyFk.Xsfk.fkje.ToString + ":" + MyFk.Xsfk.onlyid.ToString

                xs_info += ":{xsje}:{yhje}:{payje}:{sp_count}:{vou_count}:{vou_ms}"

                sum_yhje += MyFk.Xsfk.fkje.value   '加入到优惠金额.因为代金券有十几种.所以无法从xums的表里面获取.只能在列表里面获取.
                sPar = sPar & xs_info & ","

                count_vou += 1

            End If
        Next

        ' The placeholders are replaced across every record at once, so all records share the
        ' same receipt totals. Example: sales of 100 with vouchers of 20 and 10 give yhje=30,
        ' payje=70 and vou_count=2.
        sPar = Replace(sPar, "{xsje}", dQz_xse)
        sPar = Replace(sPar, "{yhje}", sum_yhje)
        sPar = Replace(sPar, "{payje}", dQz_xse - sum_yhje)
        sPar = Replace(sPar, "{sp_count}", count_item)
        sPar = Replace(sPar, "{vou_count}", count_vou)

        sPar = Replace(sPar, "{vou_ms}", vou_ms)

        If sPar.Trim = "" Then Return "OK:"


        ' Removes the trailing comma so the records form one comma-separated list.
        sPar = sPar.TrimEnd(",")
        ' The header carries the last record as sent, with the totals filled in.
        xs_info = Mid(sPar, InStrRev(sPar, ",") + 1)

        Dim MyWcfData As New GetWcfDataSet.AccWcfData(Me.XsUse.Para.WcfSetupFile)

        Me.XsUse.DisplayText = "正在进行【活动】支付..."

        ' The header fields are joined by commas in a fixed order: shop, till, cashier,
        ' last voucher record, period, date, time, client info, "0", receipt serial number and
        ' operator.
        sPost = "VOU_PAY_PL" & "," & Me.XsUse.Sc & "," & Me.XsUse.Skj & "," & Me.XsUse.Sky & ","
        sPost = sPost & xs_info & "," & Me.XsUse.Ny & "," & Format(Date.Now, "yyyy-MM-dd") & "," & Format(Date.Now, "HH:mm:ss") & ","
        sPost = sPost & smartOneLight.NetTools.getClientInfo("", "", "|") & ","
        sPost = sPost & "0" & ","
        sPost = sPost & Me.XsUse.Lsh.ToString() & ","
        sPost = sPost & "系统自动"    'wxid

        ' The wait form is shown before the blocking server call and updated with True
        ' afterwards.
        RaiseEvent ShowVipForm("【活动】", "正在进行【活动】请稍后...(20秒后超时.)", "", False)

        oZfry = MyWcfData.GetSeekZVip("VOU_PAY_PL", sPost, "vou", "vou", "vou", sPar)

        RaiseEvent ShowVipForm("【活动】", "正在进行【活动】请稍后....", "", True)

        ' An empty string, not "OK:", means the server could not be reached.
        If oZfry Is Nothing Then
            Me.XsUse.DisplayText = "使用【活动】出现问题.无法连接服务器.网络错误!"
            Return ""
        End If

        ' The reply is decoded with the system's default ANSI code page. Callers tell success
        ' by the "OK:" prefix; any other reply is also shown in an error box.
        sMsg = System.Text.Encoding.Default.GetString(oZfry)

        If Mid(sMsg, 1, 3) <> "OK:" Then
            WeiXinTools.showMessage(sMsg, frm_Message.Message_Icon.Error, "【活动】", ContentAlignment.MiddleCenter)
            Return sMsg
        End If

        Return sMsg

    End Function
End Class
