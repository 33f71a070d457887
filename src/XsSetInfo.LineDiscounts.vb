Imports IxdeTro.SalesClass
Imports Bralalor_WEB_Api_Class

Partial Public Class XsSetInfo
    Implements IDisposable



    ''' <summary>
    ''' Applies the pfj price to the current line, or to every line when sMode is "ALL", after the
    ''' input-size check and the pfj password prompt. Only the single-line path looks at the result:
    ''' "NONE" means the line has no pfj price and the input row is reset.
    ''' </summary>
    Public Sub ZdPfJg(Optional ByVal sMode As String = "")
        If NoXs() Then Exit Sub
        ' Val reads only the leading number and gives 0 for text that is not a number. For
        ' example, with maxNumeric "1000", input "1500" is cleared and rejected here, but input
        ' "abc" passes.
        If Val(XsUse.Text.Trim()) > Val(XsUse.Para.maxNumeric.Value) Then
            XsUse.Text = ""
            XsUse.DisplayText = "收款数据大于[" + XsUse.Para.maxNumeric.Value + "]"
        Else
            Dim sResult As String = ""
            ' A wrong or cancelled password stops here, before JsDp changes any line.
            If Not GetPasswordIfOk(XsUse.Para.PfjPassword.Value, "请输入批发价密码:") Then
                XsUse.DisplayText = "密码输入错误!!"
                Exit Sub
            End If

            If sMode = "ALL" Then
                For Each oItem In XsItems
                    ' Every line goes through JsDp on its own, with dIsOnly True and the default
                    ' "CHANGE" mode. The per-line results are ignored, so lines without a pfj
                    ' price are skipped silently.
                    JsDp(XsItemState.DPZDPFJ, "", 0, oItem, Nothing, True, Nothing)
                Next
            Else
                sResult = JsDp(XsItemState.DPZDPFJ, "", 0, NowXs, Nothing, True, Nothing)

                ' JsDpState returns "NONE" only when pfj is 0. This is separate from "NO", which
                ' means PfjCheckOk or another guard refused the change and has already set its own
                ' message.
                If sResult = "NONE" Then
                    XsUse.DisplayText = "此商品没有设置【批发价格】所以不能实现批发价!"
                    XsUse.InitRow()
                End If
            End If

        End If
    End Sub



    ''' <summary>
    ''' The checks run in order and stop at the first failure, which also sets the display message.
    ''' For example, pfj 8 with jhj 10 is refused when pfjXyJhjSale is "Y". Pfj 10 with jhj 10 is
    ''' refused only when pfjDyJhjSale is "Y".
    ''' </summary>
    Private Function PfjCheckOk(ByVal oItem As XsItemInfo) As Boolean
        If oItem.Sc0.pfj.value = 0 Then
            XsUse.DisplayText = "此商品没有设置【批发价格】所以不能实现批发价!"
            Return False
        End If
        If XsUse.Para.pfjXyJhjSale.Value = "Y" Then
            If oItem.Sc0.pfj.value < oItem.Sc0.jhj.value Then
                XsUse.DisplayText = "批发价【小于】进货价不允许销售!"
                Return False
            End If
        End If
        If XsUse.Para.pfjDyJhjSale.Value = "Y" Then
            If oItem.Sc0.pfj.value = oItem.Sc0.jhj.value Then
                XsUse.DisplayText = "批发价【等于】进货价不允许销售!"
                Return False
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Follows the same ordered pattern as PfjCheckOk, but checks hyj against jhj, and uses the
    ''' hyjXyJhjSale and hyjDyJhjSale switches to refuse a price below or equal to jhj.
    ''' </summary>
    Private Function VipCheckOk(ByVal oItem As XsItemInfo) As Boolean
        If oItem.Sc0.hyj.value = 0 Then
            XsUse.DisplayText = "此商品没有设置【会员价格】所以不能实现批发价!"
            Return False
        End If
        If XsUse.Para.hyjXyJhjSale.Value = "Y" Then
            If oItem.Sc0.hyj.value < oItem.Sc0.jhj.value Then
                XsUse.DisplayText = "会员价【小于】进货价不允许销售!"
                Return False
            End If
        End If
        If XsUse.Para.hyjDyJhjSale.Value = "Y" Then
            If oItem.Sc0.hyj.value = oItem.Sc0.jhj.value Then
                XsUse.DisplayText = "会员价【等于】进货价不允许销售!"
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Applies a percentage rate to the current line, or to all lines through JsDpALL when sMode is
    ''' "ALL". A non-zero _Zk supplies the rate directly. Otherwise the rate comes from the typed
    ''' text. Either way, the first character of the typed text is passed on as the sign flag.
    ''' </summary>
    Public Sub DpBfbZk(ByVal _Zk As Decimal, Optional ByVal sMode As String = "")
        Dim szk As String = ""

        If Val(XsUse.Text.Trim()) > Val(XsUse.Para.maxNumeric.Value) Then
            XsUse.Text = ""
            XsUse.DisplayText = "收款数据大于[" + XsUse.Para.maxNumeric.Value + "]"
            Exit Sub
        End If

        szk = XsUse.Text

        ' Without a supplied rate, the typed value must satisfy 0 < |value| <= 100. Abs lets
        ' "-10" through. Empty text counts as 0 and is refused here.
        If _Zk = 0 And (Math.Abs(Val(szk)) > 0 And Math.Abs(Val(szk)) <= 100) = False Then
            XsUse.Text = ""
            XsUse.DisplayText = "折扣额度超过界限[应在0-100之间]"
            Exit Sub
        End If


        ' A _Zk of 0 means no rate was supplied by the caller, so the typed text must be a
        ' non-zero number.
        If _Zk = 0 Then
            If NoXs() Then Exit Sub
            If XsUse.Text.Trim() = "" Then
                XsUse.DisplayText = "请输入需要优惠的折扣率!"
                XsUse.InitRow()
                Exit Sub
            End If
            szk = XsUse.Text
            XsUse.Text = ""
            If Not IsNumeric(szk) Then
                XsUse.DisplayText = "您输入的信息不是有效的数字->" + szk
                Exit Sub
            End If
            If Val(szk) = 0 Then
                XsUse.DisplayText = "折扣率为【0】无效优惠"
                Exit Sub
            End If
        End If

        Dim dZk As Decimal = 0

        ' When _Zk is given, szk still holds the typed text, so Mid(szk, 1, 1) below still takes
        ' its sign character from the input.
        If _Zk <> 0 Then dZk = _Zk Else dZk = Val(szk)


        XsUse.DisplayText = "单品百分折扣:" + dZk.ToString() + "折"
        If sMode = "ALL" Then
            ' The all-lines path records XJBFBZK and keeps earlier states, because dIsOnly is True
            ' only in the sense used by JsDpState. The single-line path records DPBFBZK with
            ' dIsOnly False.
            JsDpALL(XsItemState.XJBFBZK, Mid(szk, 1, 1), dZk, Nothing, True, Nothing)
        Else
            JsDp(XsItemState.DPBFBZK, Mid(szk, 1, 1), dZk, NowXs, Nothing, False, Nothing)
        End If

    End Sub


    ''' <summary>
    ''' Applies one state to every sale line in a single batch. check_Zk_Can_Use is tested once,
    ''' against NowXs only. Each line is then changed in "NOCHANGE" mode and rebuilt whatever its
    ''' result. The batch is wrapped by three begin calls that are closed in reverse order after the
    ''' loop. The return value is the result of the last line only.
    ''' </summary>
    Private Function JsDpALL(ByVal oStateId As XsItemState, ByVal sFh As String _
                             , ByVal nSr As Decimal _
                             , ByVal oVipItem As VipTableInfo.Yw_ListsInfo _
                             , ByVal dIsOnly As Boolean _
                             , ByVal oLyClass As LyClass) As String
        If Not check_Zk_Can_Use(oStateId.ToString, nSr.ToString, sFh, NowXs) Then
            Return "被控制!"
        End If

        ' With no lines in XsItems, the loop never runs and "NONE" is returned.
        Dim sResult As String = "NONE"
        XjOk = False

        BeginChange("CHANGE")
        Me.AllStateBeginChange("CHANGE")
        Me.AllStateBeginDelete("CHANGE")

        For Each oItem In Me.XsItems
            sResult = JsDpState(oStateId, sFh, nSr, oItem, oVipItem, dIsOnly, oLyClass, False, "NOCHANGE")
            Me.RebuildMState(oItem, "NOCHANGE")
        Next

        Me.AllStateEndChange("CHANGE")
        Me.AllStateEndDelete("CHANGE")
        EndChange("CHANGE")
        Return sResult
    End Function

    ''' <summary>
    ''' Changes a single line. dForce skips the check_Zk_Can_Use control. JsDpState always runs in
    ''' "CHANGE" mode; the sMode argument only picks the mode of RebuildMState. The rebuild runs
    ''' only when the result is exactly "CHG".
    ''' </summary>
    Private Function JsDp(ByVal oStateId As XsItemState, ByVal sFh As String _
                                , ByVal nSr As Decimal _
                                , ByVal oItem As XsItemInfo _
                                , ByVal oVipItem As VipTableInfo.Yw_ListsInfo _
                                , ByVal dIsOnly As Boolean _
                                , ByVal oLyclass As LyClass _
                                , Optional ByVal sMode As String = "CHANGE" _
                                , Optional ByVal dForce As Boolean = False) As String


        If dForce = False Then
            If Not check_Zk_Can_Use(oStateId.ToString, nSr.ToString, sFh, oItem) Then
                Return "被控制!"
            End If
        End If

        Dim sResult As String = "NONE"

        XjOk = False

        ' dRebuild is False here, so the blocks in JsDpState that delete conflicting states will
        ' run.
        sResult = JsDpState(oStateId, sFh, nSr, oItem, oVipItem, dIsOnly, oLyclass, False, "CHANGE")
        If sResult = "CHG" Then
            Me.RebuildMState(oItem, sMode)
        End If
        Return sResult
    End Function


    ''' <summary>
    ''' Dispatches on oStateId through separate If blocks, of which at most one matches. Each block
    ''' reads the line's current xsje, works out the new amount (and sometimes a new unit price or
    ''' quantity), writes it back, and records the old and new values through SetXsMState. A failed
    ''' guard returns "NO" at once. An unmatched state returns "ADD".
    ''' </summary>
    Private Function JsDpState(ByVal oStateId As XsItemState _
                               , ByVal sFh As String _
                               , ByVal nSr As Decimal _
                               , ByVal oItem As XsItemInfo _
                               , ByVal oVipItem As VipTableInfo.Yw_ListsInfo _
                               , ByVal dIsOnly As Boolean _
                               , ByVal oLyclass As LyClass _
                               , Optional ByVal dRebuild As Boolean = False _
                               , Optional ByVal sMode As String = "CHANGE") As String

        Dim sResult As String = "ADD"

        ' These two begin calls are paired with StateEndeddEvent and EndChange in the Finally at
        ' the end of the function, so every return closes them.
        BeginChange(sMode)
        oItem.StateBeginAddEvent(sMode)
        Try


        ' Records nSr against the unchanged current amount, together with sFh, and always reports
        ' "OK", whatever SetXsMState returns.
        If oStateId = XsItemState.USED Then
            Dim dvOld As Decimal = CDec(oItem.Xs.xsje.value)
            sResult = SetXsMState(oStateId, oItem, dvOld, 0, 0, nSr, 0, 0, 0, 0, dIsOnly, sFh, sMode, oVipItem, oLyclass)
            Return "OK"
        End If

        ' The rate's sign is dropped, and the rate is the share of the amount that is kept. For
        ' example, xsje 50 at rate 90 gives nv 5.00 and dv -5.00, so dv0 is 45.00. With sFh "+",
        ' dv stays +5.00 and dv0 becomes 55.00. Rate 100 leaves the amount unchanged.
        If oStateId = XsItemState.DPBFBZK Or oStateId = XsItemState.IC_DPBFBZK Or oStateId = XsItemState.XJBFBZK _
           Or oStateId = XsItemState.VIPZK Then
            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim dv As Decimal = 0
            Dim nv As Decimal = 0
            
            
            dZk = nSr
            If dZk < 0 Then dZk = 0 - dZk


            dOld = CDec(oItem.Xs.xsje.value)

            nv = dOld * (1 - dZk / 100)
            ' The discount is rounded to cents before use. For example, 3.335 becomes 3.34 and
            ' -0.125 becomes -0.13.
            dv = Math.Round(nv, 2, MidpointRounding.AwayFromZero)


            If sFh <> "+" Then
                If dv > 0 Then
                    dv = -dv
                End If

            End If

            dv0 = dOld + dv

            ' Per-unit margin check. For example, dv0 45, jhj 4 and xssl 10 give (45 - 40) / 10 =
            ' 0.5. The change is refused if mlldq is above 0.5.
            If XsUse.Para.isLite = False Then
                If oItem.Sc0.ifjczk.value = "Y" Then
                    Dim dzk1 As Decimal
                    dzk1 = (dv0 - (oItem.Xs.jhj.value * oItem.Xs.xssl.value)) / oItem.Xs.xssl.value
                    If dzk1 < oItem.Sc0.mlldq.value Then
                        RaiseEvent ShowVipFormFix("毛利检测", "指定价格的毛利小于系统中指定的数值!!(" + oItem.Sc0.spno.value + " " + oItem.Sc0.longmc.value + ")", "", False)
                        Return "NO"
                    End If
                End If
            End If

            ' When the switch is "Y", the discounted amount must stay above zero. For example,
            ' rate 0.5 on a 0.01 amount rounds to dv0 0.00 and is refused.
            If XsUse.Para.Yh_if_not_can_below_xsje.Value = "Y" And dv0 <= 0 Then
                RaiseEvent ShowVipFormFix("优惠限制", "【优惠后金额】[小于等于]单品销售金额【禁止优惠】", "", False)
                Return "NO"
            End If

            ' Both callers in this file pass dRebuild False, so when dIsOnly is set, existing
            ' XJBFBZK states on the line are deleted before this one is recorded.
            If dRebuild = False Then
                If dIsOnly Then Me.DeleteAllState(oItem, sMode, New XsItemState() {XsItemState.XJBFBZK}, True)

            End If

            ' xsje is updated before SetXsMState so the recorded state sees the new line amount.
            oItem.Xs.xsje.value = dv0

            sResult = SetXsMState(oStateId, oItem _
                       , dOld _
                       , dv0 _
                       , 0 _
                       , 0 _
                       , dv _
                       , dZk _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)
        End If

        ' Takes a fixed amount off (or adds it with "+"). For example, xsje 50 and nSr 8 give nv
        ' 42. The zero limit is checked before the margin.
        If oStateId = XsItemState.DPJEZK Then

            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nv As Decimal = 0

            dv0 = nSr
            If sFh <> "+" Then
                If dv0 > 0 Then
                    dv0 = -dv0
                End If
            End If

            dOld = CDec(oItem.Xs.xsje.value)
            nv = dOld + dv0


            If XsUse.Para.Yh_if_not_can_below_xsje.Value = "Y" And nv <= 0 Then
                RaiseEvent ShowVipFormFix("优惠限制", "【优惠后金额】[小于等于]单品销售金额【禁止优惠】", "", False)
                Return "NO"
            End If

            If XsUse.Para.isLite = False Then
                If oItem.Sc0.ifjczk.value = "Y" Then
                    Dim dzk1 As Decimal
                    ' The margin here uses the new amount nv. For example, xsje 50, dv0 -8, jhj 4
                    ' and xssl 10 give (42 - 40) / 10 = 0.2.
                    dzk1 = ((nv - (oItem.Xs.jhj.value * oItem.Xs.xssl.value)) / oItem.Xs.xssl.value)
                    If dzk1 < oItem.Sc0.mlldq.value Then
                        RaiseEvent ShowVipFormFix("毛利检测", "指定价格的毛利小于系统中指定的数值!!(" + oItem.Sc0.spno.value + " " + oItem.Sc0.longmc.value + ")", "", False)
                        Return "NO"
                    End If
                End If
            End If


            oItem.Xs.xsje.value = nv

            sResult = SetXsMState(oStateId, oItem _
                       , dOld _
                       , nv _
                       , 0 _
                       , 0 _
                       , dv0 _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If

        ' Uses the same signed adjustment as DPJEZK but with no limit or margin check. It also
        ' records the line's lsj and hyj in the two price slots.
        If oStateId = XsItemState.IC_VIPJG Then

            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nv As Decimal = 0

            dv0 = nSr
            If sFh <> "+" Then
                If dv0 > 0 Then
                    dv0 = -dv0
                End If
            End If

            dOld = CDec(oItem.Xs.xsje.value)
            nv = dOld + dv0

            oItem.Xs.xsje.value = nv

            sResult = SetXsMState(oStateId, oItem _
                       , dOld _
                       , nv _
                       , 0 _
                       , 0 _
                       , dv0 _
                       , 0 _
                       , oItem.Sc0.lsj.value _
                       , oItem.Sc0.hyj.value _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If

        ' VipCheckOk must pass before anything changes. The adjustment itself matches DPJEZK,
        ' without the zero limit or margin check.
        If oStateId = XsItemState.VIPJG Then
            If Not VipCheckOk(oItem) Then Return "NO"


            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nv As Decimal = 0

            dv0 = nSr
            If sFh <> "+" Then
                If dv0 > 0 Then
                    dv0 = -dv0
                End If
            End If

            dOld = CDec(oItem.Xs.xsje.value)
            nv = dOld + dv0

            oItem.Xs.xsje.value = nv

            sResult = SetXsMState(oStateId, oItem _
                       , dOld _
                       , nv _
                       , 0 _
                       , 0 _
                       , dv0 _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If

        ' Uses the same signed adjustment, recorded under VIPLY, with no checks.
        If oStateId = XsItemState.VIPLY Then

            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nv As Decimal = 0

            dv0 = nSr
            If sFh <> "+" Then
                If dv0 > 0 Then
                    dv0 = -dv0
                End If
            End If

            dOld = CDec(oItem.Xs.xsje.value)
            nv = dOld + dv0

            oItem.Xs.xsje.value = nv

            sResult = SetXsMState(XsItemState.VIPLY, oItem _
                       , dOld _
                       , nv _
                       , 0 _
                       , 0 _
                       , dv0 _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If


        ' Replaces the unit price with nSr and shifts the amount by the price difference times the
        ' quantity, so any earlier reductions already in xsje are kept. For example, xsdj 12, xssl
        ' 3, xsje 36 and nSr 10 give dv -6 and xsje 30.
        If oStateId = XsItemState.DPZDJG Then
            If dRebuild = False Then Me.DeleteAllState(oItem, sMode, New XsItemState() {XsItemState.DPZDJE, XsItemState.DPZDJECHGXSSL}, False)


            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nvXssl As Decimal = 0
            Dim nvDj As Decimal = 0
            Dim nvJe As Decimal = 0
            Dim nvZk As Decimal = 0
            Dim dv As Decimal = 0
            Dim nv As Decimal = 0

            nv = nSr
            nvXssl = oItem.Xs.xssl.value
            nvDj = oItem.Xs.xsdj.value
            nvJe = oItem.Xs.xsje.value
            nvZk = oItem.Xs.zkje.value
            dv = 0
            oItem.Xs.xsdj.value = nv
            dv = (nv - nvDj) * nvXssl
            oItem.Xs.xsje.value = nvJe + dv

            sResult = SetXsMState(XsItemState.DPZDJG, oItem _
                       , nvJe _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dv _
                       , 0 _
                       , nvDj _
                       , nv _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If


        ' sFh must hold two parts separated by ':'. The first part goes to Voubuy_P_id and the
        ' second to Voubuy_Vou_id. Without a colon, Split(":")(1) throws IndexOutOfRangeException.
        ' The price arithmetic matches DPZDJG.
        If oStateId = XsItemState.flash_Vou Then
            If dRebuild = False Then Me.DeleteAllState(oItem, sMode, New XsItemState() {XsItemState.flash_Vou, XsItemState.DPZDJECHGXSSL}, False)


            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nvXssl As Decimal = 0
            Dim nvDj As Decimal = 0
            Dim nvJe As Decimal = 0
            Dim nvZk As Decimal = 0
            Dim dv As Decimal = 0
            Dim nv As Decimal = 0


            Dim sp1 As String = ""
            Dim sp2 As String = ""

            nv = nSr
            nvXssl = oItem.Xs.xssl.value
            nvDj = oItem.Xs.xsdj.value
            nvJe = oItem.Xs.xsje.value
            nvZk = oItem.Xs.zkje.value
            dv = 0

            sp1 = sFh.Split(":")(0)
            sp2 = sFh.Split(":")(1)
            oItem.Voubuy_P_id = sp1
            oItem.Voubuy_Vou_id = sp2

            oItem.Xs.xsdj.value = nv
            dv = (nv - nvDj) * nvXssl
            oItem.Xs.xsje.value = nvJe + dv

            sResult = SetXsMState(XsItemState.flash_Vou, oItem _
                       , nvJe _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dv _
                       , 0 _
                       , nvDj _
                       , nv _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If


        ' Sets the line amount outright to nSr and records the difference. For example, xsje 36
        ' and nSr 30 record -6. Earlier DPZDJG and DPZDJE states are removed first, so only one
        ' fixed amount remains.
        If oStateId = XsItemState.DPZDJE Or oStateId = XsItemState.条码秤优惠 Then
            If dRebuild = False Then Me.DeleteAllState(oItem, sMode, New XsItemState() {XsItemState.DPZDJG, XsItemState.DPZDJE}, False)


            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nvJe As Decimal = 0
            Dim nvZk As Decimal = 0
            Dim dv As Decimal = 0
            Dim nv As Decimal = 0

            nv = nSr
            nvJe = oItem.Xs.xsje.value


            If XsUse.Para.Yh_if_not_can_below_xsje.Value = "Y" And nv <= 0 Then
                RaiseEvent ShowVipFormFix("优惠限制", "【优惠后金额】[小于等于]单品销售金额【禁止优惠】" + oStateId.ToString, "", False)
                Return "NO"
            End If


            oItem.Xs.xsje.value = nv
            sResult = SetXsMState(oStateId, oItem _
                       , nvJe _
                       , nv _
                       , 0 _
                       , 0 _
                       , nv - nvJe _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If


        If oStateId = XsItemState.DPZDJECHGXSSL Then
            If dRebuild = False Then Me.DeleteAllState(oItem, sMode, New XsItemState() {XsItemState.DPZDJG, XsItemState.DPZDJECHGXSSL}, False)


            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nvDj As Decimal = 0
            Dim nvJe As Decimal = 0
            Dim nvXssl As Decimal = 0
            Dim nvZk As Decimal = 0
            Dim nvNewJe As Decimal = 0
            Dim dv As Decimal = 0
            Dim nv As Decimal = 0

            ' Formatting to "0.0000" and reading the value back rounds nSr to four decimals.
            nv = CDec(Val(Format(nSr, "######0.0000")))
            nvDj = oItem.Xs.xsdj.value
            nvJe = oItem.Xs.xsje.value
            nvXssl = oItem.Xs.xssl.value
            ' The new quantity is the fixed amount divided by the unit price. For example, nSr 30
            ' and xsdj 12.5 give 2.4000. The used quantity for the item is then moved from the old
            ' xssl to this value.
            nvNewJe = CDec(Val(Format(nv / nvDj, "########0.0000")))
            DelUseSl(oItem.Xs.spno.value, nvXssl)
            AddUseSl(oItem.Xs.spno.value, nvNewJe)

            If XsUse.Para.Yh_if_not_can_below_xsje.Value = "Y" And nv <= 0 Then
                RaiseEvent ShowVipFormFix("优惠限制", "【优惠后金额】[小于等于]单品销售金额【禁止优惠】(指定金额改变数量)", "", False)
                Return "NO"
            End If

            oItem.Xs.xsje.value = nv
            oItem.Xs.xssl.value = nvNewJe

            sResult = SetXsMState(XsItemState.DPZDJECHGXSSL, oItem _
                       , nvJe _
                       , nv _
                       , nvXssl _
                       , nvNewJe _
                       , 0 _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If


        ' Returns "NONE" for a zero pfj before PfjCheckOk runs, so callers can tell "no pfj price"
        ' apart from "refused". For example, xsdj 10, pfj 8, xssl 5 and xsje 50 give dv -10 and
        ' xsje 40. Only xsje is written; the old and new unit prices go into SetXsMState.
        If oStateId = XsItemState.DPZDPFJ Then

            If oItem.Sc0.pfj.value = 0 Then Return "NONE"
            If Not PfjCheckOk(oItem) Then Return "NO"

            If dRebuild = False Then Me.DeleteAllState(oItem, sMode, New XsItemState() {XsItemState.DPZDJE, XsItemState.DPZDJECHGXSSL}, False)


            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nvDj As Decimal = 0
            Dim nvJe As Decimal = 0
            Dim nvXssl As Decimal = 0
            Dim nvZk As Decimal = 0
            Dim nvNewJe As Decimal = 0
            Dim dv As Decimal = 0
            Dim nv As Decimal = 0

            nv = oItem.Sc0.pfj.value
            nvXssl = oItem.Xs.xssl.value
            nvDj = oItem.Xs.xsdj.value
            nvJe = oItem.Xs.xsje.value
            nvZk = oItem.Xs.zkje.value
            dv = 0
            dv = (nv - nvDj) * nvXssl
            oItem.Xs.xsje.value = nvJe + dv

            sResult = SetXsMState(XsItemState.DPZDPFJ, oItem _
                       , nvJe _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dv _
                       , 0 _
                       , nvDj _
                       , nv _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If


        If oStateId = XsItemState.TmzYh Then
            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nv As Decimal = 0
            Dim dv1 As Decimal = 0
            Dim dv2 As Decimal = 0


            ' dv0 is the signed change that gets recorded, while the new amount below adds nSr as
            ' given. Both quantity slots receive the current xssl.
            dv0 = nSr
            If sFh <> "+" Then
                If dv0 > 0 Then
                    dv0 = -dv0
                End If
            End If





            dOld = CDec(oItem.Xs.xsje.value)
            nv = CDec(oItem.Xs.xsje.value + nSr)


            dv1 = oItem.Xs.xssl.value
            dv2 = oItem.Xs.xssl.value

            oItem.Xs.xsje.value = nv
            sResult = SetXsMState(oStateId, oItem _
                       , dOld _
                       , nv _
                       , dv1 _
                       , dv2 _
                       , dv0 _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , "" _
                       , sMode _
                       , oVipItem _
                       , oLyclass)

        End If
        
        
        '计时收费-计时
        If oStateId = XsItemState.cstTime Then


            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nv As Decimal = 0
            Dim dv1 As Decimal = 0
            Dim dv2 As Decimal = 0
            Dim dv3 As Decimal = 0
            Dim dv4 As Decimal = 0
            Dim dv5 As Decimal = 0


            ' Adds nSr to the line amount; for example, xsje 20 and nSr 5 give 25. It records the
            ' quantity, a fixed 1, nSr, lsj and xsdj, and passes sFh through.
            dv0 = nSr

            dOld = oItem.Xs.xsje.value
            nv = oItem.Xs.xsje.value + nSr
            dv1 = oItem.Xs.xssl.value '数量
            dv2 = 1
            dv3 = dv0
            dv4 = oItem.Xs.lsj.value
            dv5 = oItem.Xs.xsdj.value
            oItem.Xs.xsje.value = nv

            sResult = SetXsMState(XsItemState.cstTime, oItem _
                       , dOld _
                       , nv _
                       , dv1 _
                       , dv2 _
                       , dv3 _
                       , 0 _
                       , dv4 _
                       , dv5 _
                       , dIsOnly _
                       , sFh _
                       , sMode _
                       , oVipItem _
                       , oLyclass)
        End If


        '计时收费-金额
        If oStateId = XsItemState.cstTime_JE Then

            Dim dZk As Decimal = 0
            Dim dOld As Decimal = 0
            Dim dv0 As Decimal = 0
            Dim nv As Decimal = 0
            Dim dv1 As Decimal = 0
            Dim dv2 As Decimal = 0
            Dim dv3 As Decimal = 0
            Dim dv4 As Decimal = 0
            Dim dv5 As Decimal = 0


            ' nSr is the new total here. For example, xsje 20 and nSr 35 give a recorded
            ' difference of 15. The state is stored as cstTime, the same as the timed-charge block
            ' above.
            dv0 = nSr - oItem.Xs.xsje.value

            dOld = oItem.Xs.xsje.value
            nv = nSr
            dv1 = oItem.Xs.xssl.value '数量
            dv2 = 1
            dv3 = nSr
            dv4 = 0
            dv5 = 0
            oItem.Xs.xsje.value = nv

            sResult = SetXsMState(XsItemState.cstTime, oItem _
                       , dOld _
                       , nv _
                       , dv1 _
                       , dv2 _
                       , dv0 _
                       , 0 _
                       , 0 _
                       , 0 _
                       , dIsOnly _
                       , sFh _
                       , sMode _
                       , oVipItem _
                       , oLyclass)
        End If

        Return sResult
        Finally
            ' Closes the event and change scopes opened at the top, in reverse order.
            oItem.StateEndeddEvent(sMode)

            Me.EndChange(sMode)
        End Try
    End Function


    ''' <summary>
    ''' Sets a fixed line amount and recalculates the quantity from it. The line must exist,
    ''' checkCanZdJe must allow it, and the typed amount must be numeric, within maxNumeric and
    ''' above zero. Only then is JsDp called with DPZDJECHGXSSL and dIsOnly True.
    ''' </summary>
    Public Sub DpZdJeChgXssl()
        If NoXs() Then Exit Sub
        If Me.checkCanZdJe = False Then Exit Sub

        If XsUse.Text.Trim() = "" Then
            XsUse.DisplayText = "请输入需要指定的金额!"
            XsUse.InitRow()
            Exit Sub
        End If

        If Val(XsUse.Text.Trim()) > Val(XsUse.Para.maxNumeric.Value) Then
            XsUse.Text = ""
            XsUse.DisplayText = "收款数据大于[" + XsUse.Para.maxNumeric.Value + "]"
            Exit Sub
        End If

        Dim szk As String = ""
        szk = XsUse.Text
        XsUse.Text = ""
        If Not IsNumeric(szk) Then
            XsUse.DisplayText = "您输入的信息不是有效的数字->" + szk
            Exit Sub
        End If
        ' A positive amount keeps the quantity worked out in JsDpState (amount divided by unit
        ' price) from being zero or negative.
        If Val(szk) <= 0 Then
            XsUse.DisplayText = "所指定的价格不能是【0】或负数!"
            Exit Sub
        End If

        JsDp(XsItemState.DPZDJECHGXSSL, "", Val(szk), NowXs, Nothing, True, Nothing)


    End Sub

End Class
