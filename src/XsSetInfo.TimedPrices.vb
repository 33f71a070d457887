Imports smartOneLight
Imports seaPosTableInfo
Imports MicrocodeShared
Imports MicrocodeShared.MicrocodeStrIoClass


Partial Public Class XsSetInfo
    Implements IDisposable


#Region "查询是否有季节限制"
    '计算限制时段后的数量
    Private Function get_cstTime_Count(ByVal oXsItem As XsItemInfo) As Integer
        ' Counts the units of this item still free for a timed promotion: whole units of xssl,
        ' with the fraction dropped by Int, minus one for each state that is cstTime, cstTime_JE
        ' or USED. For example, xssl 3.7 with one USED state gives 3 - 1 = 2.
        Dim dCount As Integer = 0
        Dim dTmpCount As Integer = CType(Int(oXsItem.Xs.xssl.value), Integer)
        Dim dCx As Integer = 0
        Dim dHaveIn As Boolean = False
        Dim dItem As M_SaleStateItem
        For Each dItem In oXsItem.State.M_State
            If dItem.Id = XsItemState.cstTime Or dItem.Id = XsItemState.cstTime_JE Or dItem.Id = XsItemState.USED Then
                dCx += 1
            Else
                dHaveIn = False
            End If
        Next
        ' dHaveIn is only ever assigned False, so the result is always the unit count minus the
        ' matched states.
        If dHaveIn Then
            dCount = 0
        Else
            dCount = dTmpCount - dCx
        End If
        Return dCount
    End Function

    '查询是否有不允许使用优惠的状态
    Private Function check_State_Can_Use(ByVal oXsINfo As XsItemInfo) As Boolean
        Dim dRet As Boolean = True
        Dim dState As M_SaleStateItem
        ' An item with no states can always take a promotion.
        If oXsINfo.State.M_State.Count = 0 Then Return True
        dRet = True
        For Each dState In oXsINfo.State.M_State
            ' The tags are compared after UCase, so they match the upper-cased form of the
            ' "{CstTime=...}" suffix that the methods below append to promotion descriptions. Any
            ' one matching state makes the result False.
            If UCase(dState.cstTime_Cx_Mode) = "{CSTTIME=}" Then
                dRet = False
            End If
            If UCase(dState.cstTime_Cx_Mode) = "{CSTTIME=够数}" Then
                dRet = False
            End If
            If UCase(dState.cstTime_Cx_Mode) = "{CSTTIME=够金额}" Then
                dRet = False
            End If

        Next
        Return dRet
    End Function
    '只是判断是否有季节限制
    Private Function check_State_Enough_Can_Use(ByVal oXsINfo As XsItemInfo) As Boolean
        Dim dRet As Boolean = True
        Dim dState As M_SaleStateItem
        ' Same check as check_State_Can_Use, except that an Nth-item tag also blocks the item.
        If oXsINfo.State.M_State.Count = 0 Then Return True
        dRet = True
        For Each dState In oXsINfo.State.M_State
            If UCase(dState.cstTime_Cx_Mode) = "{CSTTIME=}" Then
                dRet = False
            End If
            If UCase(dState.cstTime_Cx_Mode) = "{CSTTIME=够数}" Then
                dRet = False
            End If
            If UCase(dState.cstTime_Cx_Mode) = "{CSTTIME=够金额}" Then
                dRet = False
            End If
            If UCase(dState.cstTime_Cx_Mode) = "{CSTTIME=第N个}" Then
                dRet = False
            End If

        Next
        Return dRet
    End Function

    '按第N个促销
    Private Sub set_Xs_Item_Cb_Xx(ByVal oXsInfo As XsItemInfo, ByVal dRow As DataRow)
        Dim dCbMode As String
        Dim dCb As Decimal '
        Dim dJeMode As String
        Dim dJe As Decimal '
        ' Adjusts the item's cost from the rule row. fdje keeps the cost from before the change,
        ' and dcje1 gets Sc0.jhj. Each call works from the current jhj, so ADD and BFB stack if
        ' they run twice on one item. With jhj 5: FIX with CB 4 gives 4, ADD with CB 1 gives 6,
        ' and BFB with CB 0.2 gives 5 * 1.2 = 6. An unknown mode changes nothing.
        dCbMode = GetS.CVT(dRow("cbmode").ToString)
        dCb = GetS.CNT(dRow("CB"))
        If dCbMode = "FIX" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value

            oXsInfo.Xs.jhj.value = dCb
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "固定成本:" & dCb.ToString
        End If
        If dCbMode = "ADD" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value

            oXsInfo.Xs.jhj.value = oXsInfo.Xs.jhj.value + dCb
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "增加成本:" & dCb.ToString
        End If
        If dCbMode = "BFB" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value
            oXsInfo.Xs.jhj.value = oXsInfo.Xs.jhj.value * (1 + dCb)
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "百分比成本:" & dCb.ToString
        End If
    End Sub
    Private Function set_Xs_Item_Cx_YESSL_Xx(ByVal oXsInfo As XsItemInfo, ByVal dRow As DataRow) As String
        '核算成本
        Dim dCbMode As String
        Dim dCb As Decimal '
        Dim dJeMode As String
        Dim dJe As Decimal '
        Dim dZk As Decimal = 0 '促售价折扣
        Dim dZkSm As String = "" '促售价 折扣说明
        Dim dCxSm1 As String = ""

        Dim dOst1 As String
        ' Works out the discount amount dZk for one item that has met a count, amount or Nth
        ' threshold, and books it through JsDp. It returns "" when the amount is zero, including
        ' for an unknown jemode, and "OK" when it books one.
        dCbMode = GetS.CVT(dRow("cbmode").ToString)
        dJeMode = GetS.CVT(dRow("jemode").ToString)
        dJe = GetS.CNT(dRow("je"))
        dCb = GetS.CNT(dRow("CB"))

        dCxSm1 = "实效够数优惠:" & dJe.ToString '
        dOst1 = dRow("ost1").ToString
        Dim dFisJOrJg As String = Mid(dJeMode, 1, 1)   ''J打头;优惠减少的是金额否则是价格
        If dJeMode = "FIX" Then
            ' FIX turns a target price into a difference from lsj: je 8 against lsj 10 gives -2.
            ' FIX and ADD also add that difference to zkje, and the other modes leave zkje alone.
            dZk = dJe - oXsInfo.Xs.lsj.value
            oXsInfo.Xs.zkje.value = oXsInfo.Xs.zkje.value + dZk
            oXsInfo.Xs.dcsm2.value = "CST固定售价:" & dJe.ToString
        End If
        If dJeMode = "ADD" Then
            dZk = dJe


            oXsInfo.Xs.zkje.value = oXsInfo.Xs.zkje.value + dZk

            oXsInfo.Xs.dcsm2.value = "CST加减售价:" & dJe.ToString
        End If
        If dJeMode = "BFB" Then
            ' BFB scales lsj: lsj 10 with je 0.8 gives 8.00, rounded half away from zero to two
            ' places, and books its difference from lsj, -2.
            dZk = oXsInfo.Xs.lsj.value * dJe
            dZk = Math.Round(dZk, 2, MidpointRounding.AwayFromZero)
            oXsInfo.Xs.dcsm2.value = "CST百分比售价:" & dZk.ToString
            dZk = dZk - oXsInfo.Xs.lsj.value
        End If
        If dJeMode = "JIX" Then
            dZk = dJe
            oXsInfo.Xs.dcsm2.value = "CST固定金额:" & dJe.ToString
        End If
        If dJeMode = "JDD" Then
            ' JDD and JFB work from the line amount xsje. For example, xsje 20 with je -0.1 under
            ' JFB gives 20 + (-2) = 18.00.
            dZk = dJe + oXsInfo.Xs.xsje.value
            oXsInfo.Xs.dcsm2.value = "CST加减金额:" & dJe.ToString
        End If
        If dJeMode = "JFB" Then
            dZk = oXsInfo.Xs.xsje.value + oXsInfo.Xs.xsje.value * dJe
            dZk = Math.Round(dZk, 2, MidpointRounding.AwayFromZero)
            oXsInfo.Xs.dcsm2.value = "CST百分比金额:" & dZk.ToString
        End If

        ' Modes starting with J (JIX, JDD, JFB) are booked as an amount change under cstTime_JE.
        ' All other modes are booked as a price change under cstTime.
        If dFisJOrJg = "J" Then
            dCxSm1 = dCxSm1 & "金额->" & dJeMode & ":" & dJe.ToString
        Else
            dCxSm1 = dCxSm1 & "价格->" & dJeMode & ":" & dJe.ToString
        End If
        If dZkSm.Trim <> "" Then
            dCxSm1 = dCxSm1 & ":" & dZkSm
        End If
        dCxSm1 = dCxSm1 & "{CstTime=" & dOst1 & "}"
        If dZk = 0 Then Return ""
        If dFisJOrJg = "J" Then
            JsDp(XsItemState.cstTime_JE, "[" + dCxSm1 + "]", dZk, oXsInfo, Nothing, False, Nothing, "CHANGE", True)
        Else
            ' Price discounts for count or amount thresholds are per unit, so they are multiplied
            ' by quantity. With the Nth-item rule the amount is booked unscaled.
            If dOst1 = "够数" Or dOst1 = "够金额" Then
                dZk = dZk * oXsInfo.Xs.xssl.value
            End If
            JsDp(XsItemState.cstTime, "[" + dCxSm1 + "]", dZk, oXsInfo, Nothing, False, Nothing, "CHANGE", True)
        End If
        Return "OK"
    End Function
    '按够多少件优惠的方式
    Private Function getCstTImeJg_Supper_Ver(ByVal oXsInfo As XsItemInfo, ByVal dHave_Vip As Boolean) As Object
        ' Applies every timed rule row returned for this item, in order. Each row stamps its pid
        ' into cstTime_Id before it is applied, and changes made by earlier rows stay in place for
        ' later ones.
        Dim dRows() As DataRow = getcstTimeRows(oXsInfo)
        If dRows Is Nothing Then Return ""
        Dim dRow As DataRow
        For Each dRow In dRows
            oXsInfo.cstTime_Id = dRow("pid").ToString  ''cst_time_id
            getcstTimeJg(dRow, oXsInfo, dHave_Vip)
        Next
        Return ""
    End Function


    '计算季节价格
    Private Function getcstTimeJg(ByVal dRow As DataRow, ByVal oXsInfo As XsItemInfo, ByVal dHave_Vip As Boolean) As String
        ' Applies one timed rule row. ost1 picks the kind of rule: empty (or "-") for a plain
        ' change to this item, count or amount thresholds, or every Nth item. oje1 gives the
        ' threshold or N.
        If cstTimeTab Is Nothing Then Return ""
        If cstTimeTab.Rows.Count <= 0 Then Return ""
        Dim dUseVipJJ As String = ""
        ' The VIP entry is read from ost3 with comma and equals separators. A value of Y in any
        ' case skips the rule when the sale has no VIP.
        dUseVipJJ = Tools.getPropertyValue_User(dRow("ost3").ToString, "VIP", ",", "=", "")
        If UCase(dUseVipJJ) = "Y" And dHave_Vip = False Then Return ""
        '是否是1<N时为个
        Dim dOst1 As String
        Dim dOst2 As String
        dOst1 = dRow("ost1").ToString
        If dOst1 = "-" Then dOst1 = ""

        Dim dCxSm As String = ""
        Dim dGm As cst_Time_Gm = Nothing
        dOst2 = dRow("ost2").ToString

        Dim dJe As Decimal = GetS.CNT(dRow("je"))
        Dim dCb As Decimal = GetS.CNT(dRow("CB"))
        Dim dCbMode As String = GetS.CVT(dRow("cbmode").ToString)
        Dim dJeMode As String = GetS.CVT(dRow("jemode").ToString)
        Dim dZk As Decimal = 0 '促售价折扣
        Dim dZkSm As String = "" '促售价 折扣说明
        oXsInfo.Xs.zksm.value = ""
        ' For rules other than count, amount or Nth-item thresholds, the cost is adjusted here.
        ' Threshold rules adjust the cost of each item in their group below.
        If dOst1 <> "够数" And dOst1 <> "够金额" And dOst1 <> "第N个" Then
            set_Xs_Item_Cb_Xx(oXsInfo, dRow)
        End If
        If dOst1.Trim = "" Then
            ' For the plain rule, FIX, ADD and BFB also set the unit price xsdj directly, in
            ' addition to producing the discount that is booked below.
            If dJeMode = "FIX" Then
                dZk = dJe - oXsInfo.Xs.lsj.value  '
                oXsInfo.Xs.dcsm2.value = "*固定售价:" & dJe.ToString
                oXsInfo.Xs.xsdj.value = dJe
            End If
            If dJeMode = "ADD" Then
                dZk = dJe
                oXsInfo.Xs.xsdj.value = oXsInfo.Xs.xsdj.value + dJe
                oXsInfo.Xs.dcsm2.value = "*加减售价:" & dJe.ToString
            End If
            If dJeMode = "BFB" Then
                dZk = oXsInfo.Xs.lsj.value * dJe
                dZk = Math.Round(dZk, 2, MidpointRounding.AwayFromZero)
                oXsInfo.Xs.xsdj.value = dZk
                oXsInfo.Xs.dcsm2.value = "*百分比售价:" & dZk.ToString
                dZk = dZk - oXsInfo.Xs.lsj.value
            End If
            If dJeMode = "JIX" Then
                dZk = dJe
                oXsInfo.Xs.dcsm2.value = "*固定金额:" & dJe.ToString
            End If
            If dJeMode = "JDD" Then
                dZk = dJe + oXsInfo.Xs.xsje.value
                oXsInfo.Xs.dcsm2.value = "*加减金额:" & dJe.ToString
            End If
            If dJeMode = "JFB" Then
                dZk = oXsInfo.Xs.xsje.value + oXsInfo.Xs.xsje.value * dJe
                dZk = Math.Round(dZk, 2, MidpointRounding.AwayFromZero)
                oXsInfo.Xs.dcsm2.value = "*百分比金额:" & dZk.ToString
            End If
            Dim dPricejm As String = Mid(dJeMode, 1, 1)   ''J打头;优惠减少的是金额否则是价格
            If dPricejm = "J" Then
                dCxSm = dCxSm & "金额->" & dJeMode & ":" & dJe.ToString
            Else
                dCxSm = dCxSm & "价格->" & dJeMode & ":" & dJe.ToString
            End If
            If dZkSm.Trim <> "" Then
                dCxSm = dCxSm & ":" & dZkSm
            End If
            dCxSm = dCxSm & "{CstTime=" & dOst1 & "}"
            ' A zero discount ends the method here. When ost1 is empty, none of the threshold
            ' branches below would match anyway.
            If dZk = 0 Then Return ""
            If dPricejm = "J" Then
                JsDp(XsItemState.cstTime_JE, "[" + dCxSm + "]", dZk, oXsInfo, Nothing, False, Nothing, "CHANGE", False)
            Else
                ' Price-type discounts are per unit, so they are always multiplied by xssl here.
                ' Amount types are booked as they are.
                dZk = dZk * oXsInfo.Xs.xssl.value
                JsDp(XsItemState.cstTime, "[" + dCxSm + "]", dZk, oXsInfo, Nothing, False, Nothing, "CHANGE", False)

            End If
        End If


        ' Val reads the leading number of oje1. Text that is not a number gives 0, and the
        ' threshold branches then return without changes.
        Dim dsl As Decimal = Val(dRow("oje1").ToString)
        '查看是否有符合的
        If dOst1 = "够数" Or dOst1 = "够金额" Then
            dGm = Get_All_CstTime_Enough_SpList(dRow, oXsInfo.Xs.spno.value)
            If dGm Is Nothing Then Return ""
            If dGm.Items.Count <= 0 Then Return ""
            If dsl <= 0 Then Return ""
            ' The group total is looked up by the mode name, which is either a quantity or an
            ' amount. Below the threshold nothing is applied. At or above it, every item in the
            ' group that has not yet used this mode gets the cost change and the discount.
            Dim dGmSl As Decimal = dGm.Enough_Sl_Sum(dOst1)

            If dOst1 = "够数" Then
                If dGmSl < dsl Then Return "" '不够数
                dCxSm = dOst1 & "(" & dsl.ToString & ")"   '参与第1个优惠
            End If
            If dOst1 = "够金额" Then
                If dGmSl < dsl Then Return ""
                dCxSm = dOst1 & "(" & dsl.ToString & ")"   '参与第1个优惠
            End If
            Dim dSl_ As Integer = Convert.ToInt32(dGmSl)
            '循环每一个
            If dOst1 = "够数" Then
                For Each dList As cst_Time_Xs_item In dGm.Items
                    If dList.Have_Cx(dOst1) = False Then
                        set_Xs_Item_Cb_Xx(dList.xs_item, dRow)
                        set_Xs_Item_Cx_YESSL_Xx(dList.xs_item, dRow)
                    End If
                Next
            End If

            If dOst1 = "够金额" Then
                For Each dList As cst_Time_Xs_item In dGm.Items
                    If dList.Have_Cx(dOst1) = False Then
                        set_Xs_Item_Cb_Xx(dList.xs_item, dRow)
                        set_Xs_Item_Cx_YESSL_Xx(dList.xs_item, dRow)
                    End If
                Next
            End If
        End If
        '-------------------------------------------------------------------------------------
        If dOst1 = "第N个" Then
            ' N-th item rule. Only whole groups of N take part. For example, sl_sum 7 with N = 3
            ' gives Int(7 / 3) * 3 = 6, so items 0 to 5 take part and item 6 is left out.
            dGm = Get_All_CstTime_SpList(dRow, oXsInfo.Xs.spno.value)
            If dGm Is Nothing Then Return ""
            If dGm.Items.Count <= 0 Then Return ""
            If dsl <= 0 Then Return ""
            '如果满足
            Dim dMinCount As Integer = dGm.sl_sum
            Dim dNs As Integer = Convert.ToInt32(Int((dMinCount / dsl)) * dsl)
            Dim dSerailItem As cst_Time_Xs_item
            Dim dMaxItem As cst_Time_Xs_item = Nothing
            Dim dCstTimeCount As New List(Of cst_Time_Xs_item)
            dCxSm = ""
            ' Loop indexes run over dGm.Items up to sl_sum, so they assume one entry in Items per
            ' counted unit.
            For K As Integer = 0 To dMinCount - 1
                If K + 1 > dNs Then Exit For
                dCstTimeCount.Add(dGm.Items(K))
            Next
            If dCstTimeCount.Count <= 0 Then Return ""
            ' With ost2 equal to "全部降价", every participating item gets the discount, not only
            ' every Nth one.
            If dOst2 = "全部降价" Then
                For K As Integer = 0 To dMinCount - 1
                    If K + 1 > dNs Then Exit For
                    dSerailItem = dGm.Items(K)
                    set_Xs_Item_Cb_Xx(dSerailItem.xs_item, dRow)
                    dCxSm = "[全部降价够" & dsl.ToString & "个优惠]." & dOst2
                    dCxSm = dCxSm & "{CstTime=" & dOst1 & "}"
                    set_Xs_Item_Cx_YESSL_Xx(dSerailItem.xs_item, dRow)
                Next
                Return ""
            End If
            ' get_Can_Cst may pick a single item from the candidates according to ost2. When it
            ' returns Nothing, the Nth, 2Nth and later items are chosen by position instead.
            dMaxItem = dGm.get_Can_Cst(dCstTimeCount, dOst2)

            For K As Integer = 0 To dMinCount - 1
                If K + 1 > dNs Then Exit For
                dSerailItem = dGm.Items(K)
                set_Xs_Item_Cb_Xx(dSerailItem.xs_item, dRow)
                dCxSm = "[参与第" & dsl.ToString & "个优惠]." & dOst2
                dCxSm = dCxSm & "{CstTime=" & dOst1 & "}"
                If dMaxItem Is Nothing Then
                    ' With N = 3, positions 3 and 6 get the discount, and the other participants
                    ' are marked USED with a zero amount. USED states are subtracted in
                    ' get_cstTime_Count.
                    If (K + 1) Mod dsl <> 0 Then
                        JsDp(XsItemState.USED, dCxSm, 0, dSerailItem.xs_item, Nothing, False, Nothing, "CHANGE", True)
                    Else
                        set_Xs_Item_Cx_YESSL_Xx(dSerailItem.xs_item, dRow)
                    End If
                Else

                    ' When an item was picked, only that item gets the discount. Every other
                    ' participant is still marked USED.
                    If dMaxItem.Equals(dSerailItem) Then
                        set_Xs_Item_Cx_YESSL_Xx(dSerailItem.xs_item, dRow)
                    Else
                        JsDp(XsItemState.USED, dCxSm, 0, dSerailItem.xs_item, Nothing, False, Nothing, "CHANGE", True)
                    End If
                End If
            Next
        End If
        Return ""
    End Function
#End Region

    End Class
