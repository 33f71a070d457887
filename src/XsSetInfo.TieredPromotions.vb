Imports VB = Microsoft.VisualBasic
Imports seaPosTableInfo

Partial Public Class XsSetInfo
    ''' <summary>
    ''' Reads the promotion mode and type from the rule, opens change tracking on the set and on all
    ''' states, hands off to the one handler whose mode matches, then closes tracking; every case
    ''' compares the same upper-cased mode, so at most one handler runs per call.
    ''' </summary>
    Public Sub StartCx(ByVal oCx As CxCritical.Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), oCx1SelectEd As List(Of Cx1Selected))
        Dim sMode As String = oCx.GetCxMode("MODE")
        ' The type value is passed unchanged to every handler, which stores it with each promotion
        ' state it creates.
        Dim oLx As String = oCx.GetCxMode("LX")
        '开始更改！
        Me.BeginChange("NOCHANGE")
        ' These three Begin calls with "NOCHANGE" must run before any handler edits lines, and the
        ' matching End calls with "CHANGE" below close them; there is no Try here, so the End
        ' calls run only when the handler returns normally.
        Me.AllStateBeginChange("NOCHANGE")
        Me.AllStateBeginDelete("NOCHANGE")
        Select Case UCase(sMode)
            Case "本身降价"
                SelfDownSale(oCx, oLx, sMode)
            Case "其他降价"
                OtherDownSaleV2(oCx, oCx0SelectEd, oCx1SelectEd, oLx, sMode)
            Case "整体优惠"
                AllDownJe(oCx, oCx0SelectEd, oCx1SelectEd, oLx, sMode)
        End Select
        ' The gift mode is tested in its own If rather than in the Select; since the mode is a
        ' single value, it still never runs alongside another handler.
        If UCase(sMode) = "赠送" Then
            CxZsV2(oCx, oCx0SelectEd, oCx1SelectEd, oLx, sMode)
        End If
        ' The three quantity-based modes: a price on the Nth unit, one price for the whole lot
        ' once the threshold is reached, and a fixed amount at that threshold.
        Select Case UCase(sMode)
            Case "第N个降价"
                NPointSaleDown(oCx, oCx0SelectEd, oCx1SelectEd, oLx, sMode)
            Case "够数全降价"
                NPointAllDownV2(oCx, oCx0SelectEd, oCx1SelectEd, oLx, sMode)
            Case "够数变金额"
                NPointAllDownJeV2(oCx, oCx0SelectEd, oCx1SelectEd, oLx, sMode)
        End Select
        ' Closes the tracking opened above, after all amount and state changes for this rule are
        ' done.
        Me.AllStateEndChange("CHANGE")
        Me.AllStateEndDelete("CHANGE")
        Me.EndChange("CHANGE")
    End Sub
    ''' <summary>
    ''' For each product in the rule's break-point list, walks the sale lines of that product in
    ''' order and keeps a running unit count across them; each line's usable quantity is split into
    ''' break-point slices starting from that count, and each slice is turned into an amount state.
    ''' </summary>
    Private Sub NPointAllDownJeV2(ByVal oCx As CxCritical.Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim oCxXsPartnerList As New List(Of CxXsPartner)
        ' One GUID is shared by every state created in this call, so all of them are tagged as one
        ' application of the rule.
        Dim sGudi As String = System.Guid.NewGuid.ToString
        Dim xPointSl As Decimal = 0
        Dim oItem As Cx1Selected = Nothing
        Dim nCurTotalUseSl As Integer = 0
        Dim nCurTotalUseSlX As Decimal = 0
        Dim oXpointList As New XpointList
        Dim oXpointSlUse As M_SaleStateItem = Nothing
        Dim spJgV As Decimal = 0
        Dim xsListV As New List(Of XsItemInfo)
        Dim nRepeatSlX As Integer = 0
        Dim bDelete As Boolean = False
        Dim spJe As Decimal = 0
        Dim nextSpJe As Decimal = 0
        Dim oXpointSlUseList As New XpointSlUseList
        Dim bCanUse As Boolean = True
        ' Builds the per-product break-point lists from the selected rule items; the loop below
        ' reads only their product code and break points.
        oXpointList.CovertDownJeToMe(oCx1SelectEd)
        For Each oDwonPoint As XpointSpnoList In oXpointList.Items
            ' The running unit count restarts for each product, so break-point numbering is per
            ' product.
            nCurTotalUseSl = 0
            For Each xsItem As XsItemInfo In XsItems
                If xsItem.Xs.spno.value = oDwonPoint.sSpno Then
                    ' Lines are added before any eligibility check, and this list is not cleared
                    ' between products, so later states get every matched line seen so far as
                    ' partners.
                    xsListV.Add(xsItem)
                    bCanUse = True
                    ' Quantity on this line still open to this mode; a result of 0 skips the line
                    ' entirely.
                    xPointSl = GetSpCanuseRepeatSl("够数变金额", xsItem)
                    If xPointSl <> 0 Then

                        ' When the line already holds a state of this mode, it is kept only while
                        ' nothing has been added in this call; its quantity then still counts
                        ' toward the running total so later lines continue the numbering after it.
                        ' Once a state has been added, old states on later lines are removed and
                        ' recomputed.
                        If xsItem.GetXpointotherIfExists("够数变金额") <> False Then
                            If bDelete = True Then
                                RemoveAllCxState("够数变金额", xsItem)
                            Else
                                bCanUse = False
                                nCurTotalUseSl = nCurTotalUseSl + xPointSl
                            End If
                        End If
                        If bCanUse <> False Then
                            ' Splits this line's quantity into slices, each tied to a break point,
                            ' starting after the units already counted.
                            oXpointSlUseList.CovertToMe(oDwonPoint, nCurTotalUseSl, xPointSl)
                            For Each oXpointSlUseV As XpointSlUse In oXpointSlUseList.Items
                                ' Amount for the slice is the rule's amount per unit for that
                                ' break point, looked up with the line's list price, times the
                                ' slice quantity.
                                spJgV = oXpointList.GetOtherJeBySpno(xsItem.Xs.spno.value, oXpointSlUseV.xPoint, xsItem.Xs.lsj.value)
                                If spJgV <> -1 Then
                                    spJgV = spJgV * oXpointSlUseV.nUsesl
                                    ' The break point is passed both as the state's point quantity
                                    ' and as its index.
                                    Call AddAllXpointJeState(sLx, sMode, oCx, xsItem, xsListV, oXpointSlUseV.xPoint, oXpointSlUseV.xPoint, oXpointSlUseV.nUsesl, spJgV, sGudi) '符合促销才加促销支持
                                    bDelete = True
                                End If
                                ' Advances the running count by each slice, so the next line
                                ' starts at the right unit.
                                nCurTotalUseSl = nCurTotalUseSl + oXpointSlUseV.nUsesl
                            Next
                        End If
                    End If
                End If
            Next
        Next

        oCxXsPartnerList.Clear()
        oCxXsPartnerList = Nothing
        oXpointList.Items.Clear()
        oXpointList.Dispose()
        xsListV.Clear()
        xsListV = Nothing
        oXpointSlUseList.Items.Clear()
        oXpointSlUseList = Nothing

    End Sub
    ''' <summary>
    ''' Applies the fixed-amount deal to every line of the current line's product: the pooled
    ''' quantity is split into full threshold groups and a remainder, and each line gets an amount
    ''' change for its share, either updating its existing state or adding a new one.
    ''' </summary>
    Private Sub NPointAllDownJe(ByVal oCx As CxCritical.Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim sGudi As String
        sGudi = System.Guid.NewGuid.ToString
        Dim nMaxSl As Integer = 0
        '降价后金额
        Dim nextMaxJe As Decimal = 0
        Dim nCanuseJe As Integer = 0

        Dim oXpointList As New XpointList
        Dim spJg As Decimal = 0
        Dim nextSpJg As Decimal = 0
        Dim OnextnSl As Decimal = 0
        Dim xsList As New List(Of XsItemInfo)

        Dim ojeXsList As New List(Of AllSaleDownCanUseItem)
        Dim ojeXsListItem As AllSaleDownCanUseItem = Nothing

        Dim oXpointSlUse As M_SaleStateItem = Nothing
        Dim spJgV As Decimal = 0
        Dim nRepeatSlX As Decimal = 0
        Dim nCanUsedSl As Decimal = 0
        Dim nCanUseSlX As Decimal = 0
        Dim nCanUseSlY As Decimal = 0
        Dim nUsedSl As Decimal = 0
        Try
            oXpointList.CovertDownJeToMe(oCx1SelectEd)
            For Each nextXs As XpointSpnoList In oXpointList.Items
                ' Only the break-point list for the product on the current sale line is handled;
                ' other products in the rule are skipped.
                If nextXs.sSpno = NowXs.Xs.spno.value Then
                    nMaxSl = 1
                    ' Threshold quantity for the product, used below as the group size.
                    nCanuseJe = oXpointList.GetMaxSl(nextXs.sSpno)
                    '降价后总价格
                    nextMaxJe = 0
                    xsList.Clear()
                    For Each xsItem In XsItems
                        ' Product codes are matched case-insensitively here.
                        If UCase(xsItem.Xs.spno.value) = UCase(nextXs.sSpno) Then
                            '符合个数的记录
                            xsList.Add(xsItem)
                        End If
                    Next
                    nRepeatSlX = 0
                    nextMaxJe = 0
                    For Each xsItemV In xsList         '降价后总数量
                        ' Despite its name, nextMaxJe accumulates the usable unit quantity of all
                        ' matching lines; only lines with a nonzero quantity enter the working
                        ' list.
                        nRepeatSlX = GetSlDownJe("够数变金额", xsItemV)
                        nextMaxJe = nextMaxJe + nRepeatSlX
                        If nRepeatSlX <> 0 Then
                            ojeXsListItem = New AllSaleDownCanUseItem
                            ojeXsListItem.oXs = xsItemV
                            ' nCanUsedSl is never changed in this method, so the stored point
                            ' quantity is always 0 here.
                            ojeXsListItem.xPointSl = nCanUsedSl
                            ojeXsListItem.nCanUseSl = nRepeatSlX
                            ojeXsList.Add(ojeXsListItem)
                        End If
                    Next
                    '总个数
                    nMaxSl = Int(nextMaxJe / nCanuseJe)      '降价后个数
                    OnextnSl = nextMaxJe Mod nCanuseJe       '降价后余下个数
                    If nMaxSl >= 1 Then
                        '以前降价前单价
                        spJg = oXpointList.GetJgByJe(nextXs.sSpno, nCanuseJe)
                    Else
                        ' With no full group, the remainder's own rate is used for both parts.
                        spJg = oXpointList.GetJgByJe(nextXs.sSpno, OnextnSl)
                    End If

                    '降价后单价
                    If OnextnSl = 0 Then
                        nextSpJg = spJg
                    Else
                        nextSpJg = oXpointList.GetJgByJe(nextXs.sSpno, OnextnSl)
                    End If
                    Dim nFirst As Decimal = 0
                    Dim nFirstAllSl As Decimal = 0
                    Dim nLastSl As Decimal = 0
                    Dim nLastAllSl As Decimal = 0
                    nLastSl = nextMaxJe Mod nCanuseJe

                    If Int(nextMaxJe / nCanuseJe) >= 1 Then
                        ' Units covered by full groups; for 7 units at threshold 3 this is 6. It
                        ' stays 0 when no group is full, which switches the pricing loop to the
                        ' per-position branch.
                        nFirst = nextMaxJe - (nextMaxJe Mod nCanuseJe)
                    End If
                    nFirstAllSl = nFirst
                    nLastAllSl = nLastSl


                    ' The partner list is rebuilt from the eligible lines only, so states created
                    ' below do not name lines with no usable quantity.
                    xsList.Clear()
                    For Each xsItemV In ojeXsList
                        xsList.Add(xsItemV.oXs)
                    Next

                    ' Lines are priced in list order against the pool of full-group units. Example
                    ' with threshold 3 and lines of 4 and 3 units: the first line takes 4 units at
                    ' the group rate, leaving 2; the second takes 2 at the group rate and 1 at the
                    ' remainder rate.
                    For Each xsItemV In ojeXsList
                        oXpointSlUse = xsItemV.oXs.GetXpointDownJeIfExists("够数变金额")
                        nUsedSl = xsItemV.nCanUseSl
                        ' Running unit total over eligible lines; it becomes the point quantity of
                        ' any new state.
                        nCanUseSlX = nCanUseSlX + nUsedSl
                        If nFirst <> 0 Then
                            If nUsedSl >= (nFirstAllSl) Then
                                spJgV = (nFirstAllSl) * spJg
                                spJgV = spJgV + (xsItemV.nCanUseSl - (nFirstAllSl)) * nextSpJg
                            Else
                                spJgV = xsItemV.nCanUseSl * spJg
                            End If
                            nFirstAllSl = Math.Max(nFirstAllSl - nUsedSl, 0D)
                        Else
                            ' With no full group, the rate is looked up by the running total
                            ' modulo the threshold.
                            spJgV = nUsedSl * oXpointList.GetJgByJe(xsItemV.oXs.Xs.spno.value, (nCanUseSlX Mod nCanuseJe))
                            nLastAllSl = nLastAllSl - nUsedSl
                        End If

                        If Not oXpointSlUse Is Nothing Then
                            ' An existing state is rewritten only when its amount changed, which
                            ' avoids resetting and re-raising display events for unchanged lines.
                            If oXpointSlUse.Value <> spJgV Then
                                '如果降价前已有“够数全降价”的记录，则先删除原记录
                                Call ReSetDelState(xsItemV.oXs, oXpointSlUse)
                                ' The old amount is read after ReSetDelState has run, and the new
                                ' amount is the old one plus the computed change.
                                oXpointSlUse.oldJe = xsItemV.oXs.Xs.xsje.value
                                oXpointSlUse.Value = spJgV
                                oXpointSlUse.newJe = oXpointSlUse.oldJe + oXpointSlUse.Value
                                xsItemV.oXs.Xs.xsje.value = oXpointSlUse.newJe
                                xsItemV.oXs.StateReShowEvent(oXpointSlUse, "NOCHANGED")
                                Call SetXsValue(xsItemV.oXs)
                            End If
                        Else
                            ' Lines without a state get a new one, with the running total as point
                            ' quantity and index 0.
                            Call AddAllXpointJeState(sLx, sMode, oCx, xsItemV.oXs, xsList, nCanUseSlX, 0, nUsedSl, spJgV, sGudi)
                        End If

                    Next
                End If
            Next
        Catch err As Exception
            ' Any failure in the calculation is logged and shown to the user; the Finally still
            ' releases the working lists.
            WriteError(err, "")
            MsgBox(err.Message)
        Finally
            oXpointList.Items.Clear()
            oXpointList.Dispose()
            xsList.Clear()
            ojeXsList.Clear()
            ojeXsList = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Adds nJe directly to the line's sales amount, so nJe is an amount change, not a unit price;
    ''' it then records a state holding the shared GUID, the used quantity, and every line in
    ''' oXsList (the line itself included) as partners, and writes the matching summary state.
    ''' </summary>
    Private Sub AddAllXpointJeState(ByVal sLx As String, ByVal sMode As String, ByVal oCx As CxCritical.Critical, ByVal oXsItem As XsItemInfo, ByVal oXsList As IList(Of XsItemInfo), ByVal xPointSl As Decimal, ByVal xPointIndex As Integer, ByVal nUseSl As Decimal, ByVal nJe As Decimal, ByVal sGudi As String)
        With oXsItem
            Dim nSl As Decimal = nUseSl
            Dim oldJe As Decimal = .Xs.xsje.value
            Dim zkje As Decimal = .Xs.zkje.value
            Dim nextJg As Decimal
            nextJg = 0
            nextJg = oldJe + nJe
            .Xs.xsje.value = nextJg
            '默认就是一个品项有效
            '加入促销的品项起作用
            Dim oCxState As New XsCxState
            oCxState.Guid = sGudi
            oCxState.XsSet = Me
            oCxState.Critical = oCx
            oCxState.UseSl = nUseSl
            ' Use and repeat quantity are both set to the slice quantity.
            oCxState.RepeatSl = nUseSl
            oCxState.XpointSl = xPointSl
            For Each nextItem As XsItemInfo In oXsList
                oCxState.partner.Add(nextItem)
            Next
            Call .AddCxState(oCxState, False)
            ' The old amount and the change are passed so the summary state can show the line
            ' before and after the promotion.
            Call SetCxMState(sLx, sMode, False, "", oXsItem, nUseSl, oldJe, 0, 0, 0, nJe, 0, 0, 0, False, "", "NOCHANGE", oCxState, xPointSl, xPointIndex)
        End With
    End Sub
    ''' <summary>
    ''' Applies the whole-lot price to every line of the current product: the pooled quantity is
    ''' split into full threshold groups and a remainder, and each line's units are repriced at the
    ''' group rate or the remainder rate, with lines that cross the boundary split into two states.
    ''' </summary>
    Private Sub NPointAllDownV2(ByVal oCx As CxCritical.Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim sGudi As String
        sGudi = System.Guid.NewGuid.ToString
        Dim nMaxSl As Integer = 0
        '降价后金额
        Dim nextMaxJe As Decimal = 0
        Dim nCanuseJe As Integer = 0

        Dim oXpointList As New XpointList
        Dim spJg As Decimal = 0
        Dim nextSpJg As Decimal = 0
        Dim OnextnSl As Decimal = 0
        Dim xsList As New List(Of XsItemInfo)

        Dim ojeXsList As New List(Of AllSaleDownCanUseItem)
        Dim ojeXsListItem As AllSaleDownCanUseItem = Nothing

        Dim oXpointSlUse As M_SaleStateItem = Nothing
        Dim spJgV As Decimal = 0
        Dim nRepeatSlX As Decimal = 0
        Dim nCanUsedSl As Decimal = 0
        Dim nCanUseSlX As Decimal = 0
        Dim nCanUseSlY As Decimal = 0
        Dim nUsedSl As Decimal = 0
        Try     '第一个降价个数部分
            oXpointList.CovertToMe(oCx1SelectEd)
            For Each nextXs As XpointSpnoList In oXpointList.Items
                ' Only the current line's product is processed, as in the fixed-amount version.
                If nextXs.sSpno = NowXs.Xs.spno.value Then
                    nMaxSl = 1
                    nCanuseJe = oXpointList.GetMaxSl(nextXs.sSpno)
                    '降价后总价格
                    nextMaxJe = 0
                    xsList.Clear()
                    For Each xsItem In XsItems
                        If UCase(xsItem.Xs.spno.value) = UCase(nextXs.sSpno) Then
                            '符合个数的记录
                            xsList.Add(xsItem)
                        End If
                    Next
                    nRepeatSlX = 0
                    nextMaxJe = 0
                    For Each xsItemV In xsList
                        ' Usable quantity for this mode on the line; the value left in nCanUsedSl
                        ' is stored with the item and later used to find the line's existing
                        ' state.
                        nRepeatSlX = GetSpNoMaxSl("够数全降价", xsItemV, nCanuseJe, nCanUsedSl)
                        nextMaxJe = nextMaxJe + nRepeatSlX
                        If nRepeatSlX <> 0 Then
                            ojeXsListItem = New AllSaleDownCanUseItem
                            ojeXsListItem.oXs = xsItemV
                            ojeXsListItem.xPointSl = nCanUsedSl
                            ojeXsListItem.nCanUseSl = nRepeatSlX
                            ojeXsList.Add(ojeXsListItem)
                        End If
                    Next
                    nMaxSl = Int(nextMaxJe / nCanuseJe)
                    OnextnSl = nextMaxJe Mod nCanuseJe

                    If nMaxSl >= 1 Then
                        '第一个降价前单价
                        spJg = oXpointList.GetJgBySpno(nextXs.sSpno, nCanuseJe)
                    Else
                        spJg = oXpointList.GetJgBySpno(nextXs.sSpno, OnextnSl)
                    End If
                    '降价后单价
                    If OnextnSl = 0 Then
                        nextSpJg = spJg
                    Else
                        nextSpJg = oXpointList.GetJgBySpno(nextXs.sSpno, OnextnSl)
                    End If
                    Dim nFirst As Decimal = 0
                    Dim nFirstAllSl As Decimal = 0
                    Dim nLastSl As Decimal = 0
                    Dim nLastAllSl As Decimal = 0
                    nLastSl = nextMaxJe Mod nCanuseJe

                    If Int(nextMaxJe / nCanuseJe) >= 1 Then
                        ' Example: threshold 3 with 7 units gives 6 units in full groups and 1 in
                        ' the remainder.
                        nFirst = nextMaxJe - (nextMaxJe Mod nCanuseJe)
                    End If
                    nFirstAllSl = nFirst
                    nLastAllSl = nLastSl

                    For Each xsItemV In ojeXsList
                        ' The existing state is looked up by mode and the point quantity recorded
                        ' for this line.
                        oXpointSlUse = xsItemV.oXs.GetXpointAllIfExists("够数全降价", xsItemV.xPointSl)
                        If Not oXpointSlUse Is Nothing Then
                            ' An existing state is repriced as a whole: at the group rate while
                            ' full-group units remain, otherwise at the remainder rate.
                            If nFirstAllSl > 0 Then
                                nCanUseSlY = nCanuseJe
                                spJgV = spJg
                            Else
                                nCanUseSlY = nLastSl
                                spJgV = nextSpJg
                            End If
                            Call SetMeXpointSl("够数全降价", xsItemV.oXs, xsItemV.xPointSl, nCanUseSlY, sGudi)
                            ' The old state is reset before the line's current unit price and
                            ' amount are read, so the change is measured from those values.
                            Call ReSetDelState(xsItemV.oXs, oXpointSlUse)
                            oXpointSlUse.newLsj = spJgV
                            oXpointSlUse.newSl = xsItemV.nCanUseSl
                            oXpointSlUse.XpointSl = nCanUseSlY
                            oXpointSlUse.oldLsj = xsItemV.oXs.Xs.xsdj.value
                            oXpointSlUse.oldJe = xsItemV.oXs.Xs.xsje.value
                            oXpointSlUse.ZKL = xsItemV.oXs.Xs.zkje.value
                            ' Change in amount is (new unit price minus current unit price) times
                            ' the line's usable quantity.
                            oXpointSlUse.Value = (oXpointSlUse.newLsj - oXpointSlUse.oldLsj) * xsItemV.nCanUseSl
                            oXpointSlUse.newJe = oXpointSlUse.oldJe + oXpointSlUse.Value
                            xsItemV.oXs.Xs.xsje.value = oXpointSlUse.newJe
                            xsItemV.oXs.StateReShowEvent(oXpointSlUse, "NOCHANGED")
                            Call SetXsValue(xsItemV.oXs)
                            '如果降价前已有“够数全降价”的记录，则先删除原记录
                            If nFirstAllSl > 0 Then
                                nFirstAllSl = nFirstAllSl - xsItemV.nCanUseSl
                            Else
                                nLastAllSl = nLastAllSl - xsItemV.nCanUseSl
                            End If
                        Else
                            If nFirstAllSl > 0 Then
                                ' A new line that reaches or passes the end of the full-group
                                ' units is split. Example with threshold 3 and lines of 4 and 3
                                ' units: the first line gets 4 units at the group rate, leaving 2;
                                ' the second gets 2 units at the group rate and then 1 unit at the
                                ' remainder rate.
                                If xsItemV.nCanUseSl >= nFirstAllSl Then
                                    spJgV = spJg
                                    nUsedSl = nFirstAllSl
                                    nCanUseSlY = nCanuseJe
                                    ' xsList here still holds every line of the product gathered
                                    ' above, not only the eligible ones.
                                    Call AddAllXpointState(sLx, sMode, oCx, xsItemV.oXs, xsList, nCanUseSlY, 0, nUsedSl, spJgV, sGudi)
                                    '当前记录溢出  要继续循环
                                    spJgV = nextSpJg
                                    If (xsItemV.nCanUseSl - nFirstAllSl) > 0 Then
                                        ' The tail pool is reduced first, so the point quantity
                                        ' computed two lines below equals the tail size left
                                        ' before this line.
                                        nLastAllSl = nLastAllSl - (xsItemV.nCanUseSl - nFirstAllSl)
                                        spJgV = nextSpJg
                                        nUsedSl = xsItemV.nCanUseSl - nFirstAllSl
                                        nCanUseSlY = nUsedSl + nLastAllSl
                                        Call AddAllXpointState(sLx, sMode, oCx, xsItemV.oXs, xsList, nCanUseSlY, 0, nUsedSl, spJgV, sGudi)
                                    End If
                                    ' After the split the full-group pool is spent, so all later
                                    ' lines take the remainder branch.
                                    nFirstAllSl = 0
                                Else
                                    spJgV = spJg
                                    nUsedSl = xsItemV.nCanUseSl
                                    nCanUseSlY = nCanuseJe
                                    Call AddAllXpointState(sLx, sMode, oCx, xsItemV.oXs, xsList, nCanUseSlY, 0, nUsedSl, spJgV, sGudi)
                                    nFirstAllSl = nFirstAllSl - xsItemV.nCanUseSl
                                End If
                            Else
                                ' Lines reached after both pools are used up get no state.
                                If nLastAllSl > 0 Then
                                    spJgV = nextSpJg
                                    nUsedSl = xsItemV.nCanUseSl
                                    nCanUseSlY = nLastSl
                                    Call AddAllXpointState(sLx, sMode, oCx, xsItemV.oXs, xsList, nCanUseSlY, 0, nUsedSl, spJgV, sGudi)
                                    nLastAllSl = nLastAllSl - xsItemV.nCanUseSl
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Catch err As Exception
            WriteError(err, "")
            MsgBox(err.Message)
        Finally
            oXpointList.Items.Clear()
            oXpointList.Dispose()
            xsList.Clear()
            ojeXsList.Clear()
            ojeXsList = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reprices nUseSl units of the line at the new unit price nJg, adds the resulting change to
    ''' the line's sales amount, records a state with the shared GUID and partners, and writes the
    ''' summary state with old and new unit prices.
    ''' </summary>
    Private Sub AddAllXpointState(ByVal sLx As String, ByVal sMode As String, ByVal oCx As CxCritical.Critical, ByVal oXsItem As XsItemInfo, ByVal oXsList As IList(Of XsItemInfo), ByVal xPointSl As Decimal, ByVal xPointIndex As Integer, ByVal nUseSl As Decimal, ByVal nJg As Decimal, ByVal sGudi As String)
        With oXsItem
            '产生一个促销记录项
            Dim newJg As Decimal = nJg
            ' Despite its name, nextJg holds the quantity being repriced.
            Dim nextJg As Decimal = nUseSl
            Dim oldJg As Decimal = .Xs.xsdj.value
            Dim oldJe As Decimal = .Xs.xsje.value
            Dim zkje As Decimal = .Xs.zkje.value
            Dim nextJe As Decimal
            nextJe = 0
            ' Example: current unit price 10, new price 8, 2 units gives a change of -4.
            nextJe = (newJg - oldJg) * nextJg
            '默认就是一个品项有效
            .Xs.xsje.value = oldJe + nextJe
            '加入促销的品项起作用
            Dim oCxState As New XsCxState
            oCxState.Guid = sGudi
            oCxState.XsSet = Me
            oCxState.Critical = oCx
            oCxState.UseSl = nUseSl
            oCxState.RepeatSl = nUseSl
            oCxState.XpointSl = xPointSl
            For Each nextItem As XsItemInfo In oXsList
                ' Every other line in the list gets this line added as a partner to each of its
                ' existing states, whatever their mode, so earlier states see lines added later.
                If Not nextItem.Equals(oXsItem) Then
                    For Each nextstat As XsCxState In nextItem.CxList
                        nextstat.partner.Add(oXsItem)
                    Next
                End If
                ' The new state's partners include every line in the list, this one included.
                oCxState.partner.Add(nextItem)
            Next
            Call .AddCxState(oCxState, False)
            Call SetCxMState(sLx, sMode, False, "", oXsItem, nUseSl, oldJe, 0, 0, 0, nextJe, 0, oldJg, newJg, False, "", "NOCHANGE", oCxState, xPointSl, xPointIndex)
        End With
    End Sub
    ''' <summary>
    ''' Nth-unit pricing: for each product in the break-point list, walks the matching sale lines in
    ''' order with a running unit count, splits each line's usable quantity into break-point slices,
    ''' and adds a state at the unit price for each slice's break point.
    ''' </summary>
    Private Sub NPointSaleDownV2(ByVal oCx As CxCritical.Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim oCxXsPartnerList As New List(Of CxXsPartner)
        Dim sGudi As String = System.Guid.NewGuid.ToString
        Dim xPointSl As Decimal = 0
        Dim oItem As Cx1Selected = Nothing
        Dim nCurTotalUseSl As Integer = 0
        Dim nCurTotalUseSlX As Decimal = 0
        Dim oXpointList As New XpointList
        Dim xsListV As New List(Of XsItemInfo)
        Dim nRepeatSlX As Integer = 0
        Dim bDelete As Boolean = False
        Dim oXpointSlUse As M_SaleStateItem = Nothing
        Dim spJgV As Decimal = 0
        Dim spJe As Decimal = 0
        Dim nextSpJe As Decimal = 0
        Dim oXpointSlUseList As New XpointSlUseList
        Dim bCanUse As Boolean = True
        Dim nXpointMaxSl As Integer = 0
        oXpointList.CovertToMe(oCx1SelectEd)
        For Each oDwonPoint As XpointSpnoList In oXpointList.Items
            nCurTotalUseSl = 0
            ' Threshold for the product; it is not read again in this method.
            nXpointMaxSl = oXpointList.GetMaxSl(oDwonPoint.sSpno)
            '本单据符合促销货品时，在于促销商品相符商品数量
            For Each xsItem As XsItemInfo In XsItems
                If xsItem.Xs.spno.value = oDwonPoint.sSpno Then
                    '符合个数的记录
                    xsListV.Add(xsItem)
                    bCanUse = True
                    xPointSl = GetSpCanuseRepeatSl("第N个降价", xsItem)
                    If xPointSl <> 0 Then

                        ' As in the fixed-amount version, an existing state of this mode is kept
                        ' and its quantity counted only until this call adds a state; after that,
                        ' existing states on later lines are removed and recomputed.
                        If xsItem.GetXpointotherIfExists("第N个降价") <> False Then
                            If bDelete = True Then
                                RemoveAllCxState("第N个降价", xsItem)
                            Else
                                bCanUse = False
                                nCurTotalUseSl = nCurTotalUseSl + xPointSl
                            End If
                        End If
                        If bCanUse <> False Then
                            Dim nextnSl As Decimal = 0
                            oXpointSlUseList.CovertToMe(oDwonPoint, nCurTotalUseSl, xPointSl)
                            For Each oXpointSlUseV As XpointSlUse In oXpointSlUseList.Items
                                ' Unit price for the slice's break point; each slice is looked up
                                ' separately, so one line can carry several prices.
                                spJgV = oXpointList.GetJgBySpno(xsItem.Xs.spno.value, oXpointSlUseV.xPoint)
                                If CDbl(spJgV) <> -9999.99 Then
                                    Call AddXpointState(sLx, sMode, oCx, xsItem, xsListV, oXpointSlUseV.xPoint, oXpointSlUseV.xPoint, oXpointSlUseV.nUsesl, spJgV, sGudi) '符合促销才加促销支持
                                    bDelete = True
                                End If
                                ' Advances the running count so the next line's slices continue
                                ' from the right unit.
                                nCurTotalUseSl = nCurTotalUseSl + oXpointSlUseV.nUsesl
                            Next
                        End If
                    End If
                End If
            Next
        Next

        ' Releases the working lists once all products are processed; none of them outlive the
        ' call.
        oCxXsPartnerList.Clear()
        oCxXsPartnerList = Nothing
        oXpointList.Items.Clear()
        oXpointList.Dispose()
        xsListV.Clear()
        xsListV = Nothing
        oXpointSlUseList.Items.Clear()
        oXpointSlUseList = Nothing
    End Sub
End Class
