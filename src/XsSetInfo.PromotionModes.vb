Imports System.Xml.Serialization
Imports seaPosTableInfo, bralaLorTableInfo = seaPosTableInfo
Imports CxCritical
Partial Public Class XsSetInfo


    Implements IDisposable

#Region "商品对象(支付状态,折扣内容，"
    ''' <summary>
    ''' Generates one new GUID, writes it to every promotion state of every item in oList so that
    ''' they all count as one promotion group, and returns it. For an empty list, nothing is stamped
    ''' and the fresh GUID is still returned.
    ''' </summary>
    Private Function SetPartner(ByVal oList As List(Of XsItemInfo)) As String
        Dim sGuid As String = Guid.NewGuid().ToString
        For Each ss As XsItemInfo In oList
            For Each sa As XsCxState In ss.CxList
                sa.Guid = sGuid
            Next
        Next
        Return sGuid
    End Function
#End Region

#Region "N品赠送"
    ''' <summary>
    ''' Walks the sale items for each product code in the selected list and prices each usable unit
    ''' by its position in a repeating cycle of nRepeat units. The position i restarts at 1 for each
    ''' product code but carries across several sale lines of the same code. Example: with nRepeat 3
    ''' and two lines of 2 units each, the first line's units get positions 1 and 2, and the second
    ''' line's units get 3 and then 1.
    ''' </summary>
    Private Sub NPointSaleDown(ByVal oCx As Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim aPartner As New List(Of CxXsPartner)
        Dim sGuid As String = Guid.NewGuid.ToString()

        Dim nSl As Decimal = 0D
        Dim oCx1Info As Cx1Selected = Nothing
        Dim nRepeat As Integer = 0
        Dim nDyCanUseSl As Decimal = 0
        Dim nTotalCanuse As Integer = 0
        Dim oXpointList As New XpointList
        Dim oXcxMState As M_SaleStateItem = Nothing
        Dim nMyJg As Decimal = 0
        Dim oItem As List(Of XsItemInfo) = New List(Of XsItemInfo)
        Dim i As Integer = 0
        Dim dMyFirst As Boolean = False
        Dim nYu As Decimal = 0
        Dim nyType As Decimal = 0
        ' Regroups the selected rows by product code so that each entry holds one code's position
        ' prices.
        oXpointList.CovertToMe(oCx1SelectEd)
        For Each ss As XpointSpnoList In oXpointList.Items
            i = 1
            oItem.Clear()
            ' The highest position configured for this code sets the cycle length. A unit is only
            ' at a cycle end when i equals it.
            nRepeat = CInt(oXpointList.GetMaxSl(ss.sSpno))
            For Each s As XsItemInfo In XsItems
                If s.Xs.spno.value <> ss.sSpno Then Continue For
                ' Only units not yet used by the "第N个降价" rule are counted, so items that already
                ' carry that rule keep their earlier positions.
                nSl = GetSpCanuseRepeatSl("第N个降价", s)
                nyType = Int(nSl / nRepeat)
                nYu = nSl Mod nRepeat

                ' Items with no usable quantity are skipped, and their units do not advance i.
                If nSl <= 0 Then Continue For
                ' Once this call has added a new state, later items of the code are cleared of
                ' their other "第N个降价" states (when GetXpointotherIfExists reports any) before they
                ' are re-numbered.
                If dMyFirst Then
                    If s.GetXpointotherIfExists("第N个降价") Then RemoveAllCxState("第N个降价", s)
                End If
                For j As Integer = 1 To CInt(nSl)
                    ' If a state already exists at this position and unit index, its GUID is
                    ' reused, so newly priced units join that existing group instead of starting a
                    ' new one.
                    oXcxMState = s.GetXpointIfExists("第N个降价", i, j)
                    If oXcxMState Is Nothing Then
                        nMyJg = oXpointList.GetJgBySpno(s.Xs.spno.value, i)
                        ' When the lookup for position i returns -9999.99, the unit gets no state,
                        ' but i still advances below.
                        If CDbl(nMyJg) = -9999.99 Then
                        Else
                            ' The item is added to oItem before AddXpointState runs, so the new
                            ' state lists the item itself among its partners.
                            oItem.Add(s)
                            ' Passes position i as xPointSl, unit index j as xPointIndex, and a
                            ' quantity of 1, because each unit is priced on its own.
                            AddXpointState(sLx, sMode, oCx, s, oItem, i, j, 1, nMyJg, sGuid)
                            dMyFirst = True
                        End If

                    Else
                        sGuid = oXcxMState.CxState.Guid
                        oItem.Add(s)
                    End If
                    ' At the end of a cycle, oItem is emptied, so partner links only join items
                    ' that fall within the same cycle.
                    If i = nRepeat Then
                        i = 1
                        oItem.Clear()
                    Else
                        i = i + 1
                    End If
                Next
            Next
        Next
        aPartner.Clear()
        aPartner = Nothing
        ' Releases the grouped list built by CovertToMe at the start.
        oXpointList.Items.Clear()
        oXpointList.Dispose()
    End Sub
    ''' <summary>
    ''' Builds a partner record for a single item, with its price, used quantity, cycle position and
    ''' group GUID, and appends it to oPartNer.
    ''' </summary>
    Private Sub AddXpointPartner(ByRef oPartNer As List(Of CxXsPartner), ByVal oItem As XsItemInfo, ByVal nJg As Decimal, ByVal nUsesl As Decimal, ByVal nXpointSl As Decimal, ByVal nXpointIndex As Decimal, ByVal sGuid As String)

        Dim ss As New CxXsPartner
        ss.sGudi = sGuid
        ss.nValue = nJg
        ss.Usesl = nUsesl
        ss.Xsitem = oItem
        ss.nXpointSl = nXpointSl
        ss.nXpointIndex = nXpointIndex
        oPartNer.Add(ss)
    End Sub

    ''' <summary>
    ''' Applies a per-unit price change to one sale line and records it as a promotion state linked
    ''' to every item in oXsList. The line amount changes by (nJg − xsdj) × nUseSl. Example: xsdj
    ''' 10, nJg 6 and nUseSl 1 give ajs −4, so an xsje of 30 becomes 26.
    ''' </summary>
    Private Sub AddXpointState(ByVal sLx As String, ByVal sMode As String, ByVal oCx As Critical, ByVal oXsItem As XsItemInfo, ByVal oXsList As IList(Of XsItemInfo), ByVal xPointSl As Decimal, ByVal xPointIndex As Integer, ByVal nUseSl As Decimal, ByVal nJg As Decimal, ByVal sGudi As String)
        Dim oMyItem As XsItemInfo = oXsItem
        Dim nMyJg As Decimal = nJg
        Dim nMyUseSl As Decimal = nUseSl
        Dim xsdj As Decimal = CDec(oMyItem.Xs.xsdj.value)
        Dim xsje As Decimal = CDec(oMyItem.Xs.xsje.value)
        Dim zkje As Decimal = CDec(oMyItem.Xs.zkje.value)

        Dim ajs As Decimal = 0D

        ajs = (nMyJg - xsdj) * nMyUseSl
        oMyItem.Xs.xsje.value = xsje + ajs

        '生成补入的标准的数量。
        Dim nCxState As New XsCxState
        nCxState.Guid = sGudi
        nCxState.XsSet = Me
        nCxState.Critical = oCx
        nCxState.UseSl = nUseSl
        nCxState.RepeatSl = nUseSl
        ' Links partners both ways. Each other item in the list gets this item added to all of its
        ' existing states, and the new state lists every item in the list, including this item.
        For Each sss As XsItemInfo In oXsList
            If sss.Equals(oXsItem) = False Then
                For Each ss As XsCxState In sss.CxList
                    ss.partner.Add(oXsItem)
                Next
            End If
            nCxState.partner.Add(sss)
        Next
        oMyItem.AddCxState(nCxState, False)
        ' SetCxMState receives the line amount from before the change plus the delta ajs, and the
        ' old unit price next to the promotion price.
        SetCxMState(sLx, sMode, False, "", oMyItem, nMyUseSl, xsje, 0D, 0D, 0D, ajs, 0D, xsdj, nMyJg, False, "", "NOCHANGE", nCxState, xPointSl, xPointIndex)
    End Sub
#End Region

#Region "计算自赠情况"
    ''' <summary>
    ''' For each selected gift row with a positive quantity, adds that product to the sale through
    ''' XsUse and AddSp. It then records NowXs as a partner whose target amount is the row's nMoney
    ''' and which is flagged dJumpCx. dOk becomes True if at least one gift was added. The show text
    ''' reflects the last gift processed. With no qualifying rows, a non-null result with dOk False
    ''' is returned.
    ''' </summary>
    Private Function AddAutoZs(ByVal oCx As Critical, ByRef oPartner As List(Of CxXsPartner), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sGuid As String) As AddCxStateReturn
        Dim oHuiReturn As New AddCxStateReturn
        For Each ss As Cx1Selected In oCx1SelectEd
            If ss.nSl <= 0 Then Continue For '如果输入的数量为0则跳过继续下一个。
            ' Text and the automatic quantity must be set on XsUse before AddSp, which is called
            ' next.
            XsUse.Text = ss.sSpno

            XsUse.SetAutoSl(ss.nSl)
            AddSp("赠送", False, True, Nothing, Nothing, True, True)
            Dim oLsPar As New CxXsPartner
            oLsPar.sGudi = sGuid
            oLsPar.nValue = ss.nMoney
            oLsPar.Usesl = ss.nSl
            oLsPar.dJumpCx = True
            oLsPar.Xsitem = NowXs
            oPartner.Add(oLsPar)
            oHuiReturn.dOk = True
            oHuiReturn.sJustShowText = "买本商品赠送【" + NowXs.Xs.spno.value + " " + NowXs.Xs.longmc.value + "】"
        Next
        Return oHuiReturn
    End Function
#End Region

#Region "自赠"
    ''' <summary>
    ''' Adds the gift lines, then the purchased lines that qualify them, all under one GUID, and
    ''' finally writes a promotion state for each. Gift lines have their amount set to the gift
    ''' value. The purchased lines are flagged show-only and keep their amount.
    ''' </summary>
    Private Sub CxZsV2(ByVal oCx As Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim nJg As Decimal = CDec(0)
        Dim aPartner As New List(Of CxXsPartner)
        Dim sGuid As String = Guid.NewGuid().ToString()
        Dim dMyRight As Boolean = False
        Dim sNowJustShowText As String = ""
        Dim nCanuseSl As Decimal = 0D
        Dim oLsCx1Selected As Cx1Selected = Nothing
        Dim nUseSl As Decimal = 0
        Dim oReturn As AddCxStateReturn = Nothing
        ' Self-service sales never add gift items.
        If meVer = AppVer.Self_Sale Then Exit Sub '自助不赠送商品
        oReturn = AddAutoZs(oCx, aPartner, oCx1SelectEd, sGuid)
        ' The multiple from GetBs is stored on the result, because MakeCanUseSl below needs it to
        ' size the usable quantities.
        oReturn.nUseBs = oCx.GetBs
        If oReturn.dOk Then
            oCx.MakeCanUseSl(oReturn.nUseBs, oCx0SelectEd)
            ' dUseOneGuid True keeps every qualifying line in the same group as the gifts.
            ' dJustShow True makes these lines show-only.
            AddXsCxFromCanSelected(aPartner, oCx, oCx0SelectEd, sGuid, True, True, oReturn)
        End If

        oReturn = Nothing
        For Each ss As CxXsPartner In aPartner
            Dim oLsXsItem As XsItemInfo = ss.Xsitem

            Dim nDyZkJg As Decimal = 0D
            Dim nDyZkJe As Decimal = 0D
            Dim xsdj As Decimal = CDec(oLsXsItem.Xs.xsdj.value)
            Dim xsje As Decimal = CDec(oLsXsItem.Xs.xsje.value)
            Dim zkje As Decimal = CDec(oLsXsItem.Xs.zkje.value)
            Dim nDyz As Decimal = 0
            Dim nDyJg As Decimal = ss.nValue
            ' Show-only lines keep their amount unchanged and record a delta of 0.
            If ss.dJustShow Then
                nDyz = 0
                oLsXsItem.Xs.xsje.value = xsje
            Else
                nDyz = ss.nValue
                oLsXsItem.Xs.xsje.value = ss.nValue
                nDyZkJg = 0D
                ' For a gift line, the delta is the new amount minus the old one. Example: a gift
                ' with xsje 20 and nValue 0 is set to 0 and records nDyz −20.
                nDyz = nDyz - xsje
            End If
            Dim nCxState As New XsCxState
            nCxState.Guid = ss.sGudi
            nCxState.XsSet = Me
            nCxState.Critical = oCx
            nCxState.UseSl = ss.Usesl
            nCxState.dJumpCx = ss.dJumpCx
            ' Every state lists all items in this promotion, gift lines and qualifying lines
            ' alike.
            For Each sss As CxXsPartner In aPartner
                nCxState.partner.Add(sss.Xsitem)
            Next
            ' The dJumpCx flag is passed on, so gift lines are added differently from purchased
            ' lines.
            oLsXsItem.AddCxState(nCxState, ss.dJumpCx)
            SetCxMState(sLx, sMode, ss.dJustShow, ss.sJustShowText, oLsXsItem, ss.Usesl, xsje, 0D, 0D, 0D, nDyz, 0D, xsdj, nDyZkJg, False, "", "NOCHANGE", nCxState, 0D, 0)

        Next

        aPartner.Clear()
        aPartner = Nothing


    End Sub
#End Region

#Region "指定可用数量全部每人均摊"
    ''' <summary>
    ''' Spreads a fixed amount nJg, taken from the promotion for the current item's code, across the
    ''' qualifying lines in proportion to their amounts. The last line takes the remainder, so the
    ''' rounded shares add up exactly to nJg.
    ''' </summary>
    Private Sub AllDownJe(ByVal oCx As Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim nJg As Decimal = 0D
        Dim nCanJg As Decimal = 0D
        Dim nme As Decimal = 0D
        Dim xsdj As Decimal = 0
        Dim xsje As Decimal = 0
        Dim zkje As Decimal = 0
        Dim sSpno As String = NowXs.Xs.spno.value
        nJg = oCx.GetSpnoCxJg(NowXs.Xs.spno.value)
        ' A lookup result of -9999 ends the method before any line is touched.
        If nJg = -9999 Then Exit Sub
        Dim nLastPart As Decimal = 0D
        Dim aPartner As New List(Of CxXsPartner)
        Dim sGuid As String = Guid.NewGuid().ToString()
        Dim i As Integer = 0

        Dim oReturn As AddCxStateReturn = Nothing

        ' Collects the qualifying lines and consumes their selected quantities. The return value
        ' is the sum of their amounts, which serves as the divisor for the shares.
        nCanJg = AddPartnerByCx0(aPartner, oCx, oCx0SelectEd, sGuid)

        For Each ss As CxXsPartner In aPartner
            Dim oLsXsItem As XsItemInfo = ss.Xsitem
            xsdj = CDec(oLsXsItem.Xs.xsdj.value)
            Dim nUseSl As Decimal = ss.Usesl
            Dim nDyCxxsdj As Decimal = CDec(oLsXsItem.Xs.xsdj.value)
            Dim nDyy As Decimal = 0
            xsje = CDec(oLsXsItem.Xs.xsje.value)
            zkje = CDec(oLsXsItem.Xs.zkje.value)
            ' Example: nJg −10, nCanJg 300, and lines of 100 and 200. The first gets round(100/300
            ' × −10, 1) = −3.3, so nLastPart becomes 3.3. The last gets −10 + 3.3 = −6.7.
            If i = aPartner.Count - 1 Then
                nme = nJg + nLastPart
            Else
                ' The share is based on the line's amount before this loop changes it, because
                ' each line is updated only after its own share is computed.
                nme = CDec(Math.Round((oLsXsItem.Xs.xsje.value / nCanJg) * nJg, 1))
                nLastPart = nLastPart + (0 - nme)
            End If
            i = i + 1
            ' The per-line share already reflects the line's amount, so it is added to the amount
            ' as it is.
            nDyy = xsje + nme
            oLsXsItem.Xs.xsje.value = nDyy
            Dim nCxState As New XsCxState
            nCxState.Guid = ss.sGudi
            nCxState.XsSet = Me
            nCxState.Critical = oCx
            nCxState.UseSl = ss.Usesl
            For Each sss As CxXsPartner In aPartner
                sss.sGudi = sGuid
                nCxState.partner.Add(sss.Xsitem)
            Next
            oLsXsItem.AddCxState(nCxState, False)
            SetCxMState(sLx, sMode, ss.dJustShow, ss.sJustShowText, oLsXsItem, ss.Usesl, xsje, 0D, 0D, 0D, nme, 0D, nDyCxxsdj, xsdj, False, "", "NOCHANGE", nCxState, 0D, 0)
        Next

        aPartner.Clear()
        aPartner = Nothing

    End Sub
#End Region
#Region "指定减价比例"
    ''' <summary>
    ''' Picks the sale lines whose codes are in the selected list and gives each one a quantity.
    ''' That quantity is capped first by the promotion limit and then by what remains of the
    ''' selected row. The amount taken is consumed by adding it to the row's nUsesl, which is shared
    ''' with later callers. Returns the summed amounts of the lines that were taken.
    ''' </summary>
    Private Function AddPartnerByCx0(ByVal oPartner As List(Of CxXsPartner), ByVal oCx As Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal sGuid As String) As Decimal
        Dim TotalJg As Decimal = 0D
        Dim nCanJg As Decimal = 0D
        Dim nCanUseSl As Decimal = 0D
        Dim nUseSl As Decimal = 0D
        Dim oCx0Time As bralaLorTableInfo.Cx0Selected = Nothing
        Dim nLeft As Decimal = 0D
        Dim nDyUse As Decimal = 0D
        Dim xs0nX As Integer = oCx.GetBs

        Dim dDyHasSp As Boolean = False
        Dim dyCxsl As Decimal = 0D
        For Each s As XsItemInfo In XsItems
            ' With isonce "Y", the walk stops as soon as one line has reached the overall cap.
            If UCase(oCx.Cst0.isonce.value) = "Y" AndAlso dDyHasSp Then Exit For
            oCx0Time = CheckInCx0Selected(s.Xs.spno.value, oCx0SelectEd)
            If Not oCx0Time Is Nothing Then
                dyCxsl = oCx.GetCst0SpnoCxsl(s.Xs.spno.value)
                If UCase(oCx.Cst0.isonce.value) = "Y" Then
                    nCanUseSl = GetSpCanuseSl(s)
                    ' With isonce "Y", the cap is GetBs × cxsl × selectspz for the whole
                    ' promotion, minus the quantity already taken from earlier lines.
                    If nCanUseSl + nDyUse >= xs0nX * dyCxsl * oCx.Cst0.selectspz.value Then
                        nCanUseSl = xs0nX * dyCxsl * oCx.Cst0.selectspz.value - nDyUse
                        dDyHasSp = True
                    End If
                Else

                    ' Otherwise, each line is capped at GetBs × cxsl, after subtracting what
                    ' partners of the same code already use.
                    nCanUseSl = GetSpCanuseSl(s) - GetPartnerUseSl(s.Xs.spno.value, oPartner)
                    If nCanUseSl >= xs0nX * dyCxsl Then
                        nCanUseSl = xs0nX * dyCxsl
                        dDyHasSp = True
                    End If


                End If

                '计算本商品的可以优惠的数量
                nLeft = oCx0Time.nSl - oCx0Time.nUsesl

                ' Example: GetBs 2, cxsl 1 and 5 usable give nCanUseSl 2. A row with nSl 3 and
                ' nUsesl 0 leaves 3, so 2 are taken and nUsesl becomes 2.
                If nCanUseSl >= nLeft Then

                    dyCxsl = nLeft
                Else
                    If nLeft <= 0 Then
                        dyCxsl = 0
                    Else
                        dyCxsl = nCanUseSl
                    End If
                End If
                If dyCxsl > 0 Then
                    nCanJg = nCanJg + s.Xs.xsje.value
                    oCx0Time.nUsesl += dyCxsl

                    nDyUse = nDyUse + dyCxsl

                    Dim partner As New CxXsPartner
                    partner.sGudi = sGuid
                    partner.Usesl = dyCxsl
                    partner.Xsitem = s
                    partner.dJustShow = False
                    partner.sJustShowText = ""
                    oPartner.Add(partner)
                    TotalJg = TotalJg + nCanUseSl
                End If

            End If
        Next
        Return nCanJg

    End Function
#End Region
#Region "自助销售的处理过程"
    ''' <summary>
    ''' Reprices every related line found by AddParent to its promotion price, falling back to the
    ''' retail price lsj when the lookup is negative. All the lines share one GUID and are linked to
    ''' each other.
    ''' </summary>
    Private Sub SelfDownSale(ByVal oCx As Critical, ByVal sLx As String, ByVal sMode As String)
        Dim nJg As Decimal = 0D


        Dim nSp As String = NowXs.Xs.spno.value
        Dim nCanuseSl As Decimal = 0D
        Dim sGuid As String
        Dim xsdj As Decimal = 0
        Dim xsje As Decimal = 0
        Dim zkje As Decimal = 0

        '获取所有可能的关系，以关系表为准。
        Dim avx As New List(Of CxXsPartner)
        sGuid = Guid.NewGuid().ToString
        AddParent(avx, oCx, sGuid, False, False, "")

        For Each ss As CxXsPartner In avx
            Dim oLsXsItem As XsItemInfo = ss.Xsitem
            nJg = oCx.GetSpnoCxJg(oLsXsItem.Xs.spno.value)
            '获取此商品今后如果不在此专柜生可用的零售价,则用零售价.
            If nJg < 0 Then
                nJg = oLsXsItem.Xs.lsj.value
            End If
            Dim nUseSl As Decimal = ss.Usesl
            Dim nDyCxxsdj As Decimal = oLsXsItem.Xs.xsdj.value
            Dim nDyy As Decimal = 0
            Dim nme As Decimal = 0D
            xsdj = CDec(oLsXsItem.Xs.xsdj.value)
            xsje = CDec(oLsXsItem.Xs.xsje.value)
            zkje = CDec(oLsXsItem.Xs.zkje.value)
            nme = 0D
            ' Example: xsdj 12, price 9 and Usesl 2 give −6 added to the line amount.
            nme = (nJg - xsdj) * nUseSl
            oLsXsItem.Xs.xsje.value = xsje + nme
            Dim nCxState As New XsCxState
            nCxState.Guid = ss.sGudi
            nCxState.XsSet = Me
            nCxState.Critical = oCx
            nCxState.UseSl = ss.Usesl
            For Each sss As CxXsPartner In avx
                nCxState.partner.Add(sss.Xsitem)
            Next
            oLsXsItem.AddCxState(nCxState, False)
            SetCxMState(sLx, sMode, ss.dJustShow, ss.sJustShowText, oLsXsItem, ss.Usesl, xsje, 0D, 0D, 0D, nme, 0D, xsdj, nJg, False, "", "NOCHANGE", nCxState, 0D, 0)
        Next
        avx.Clear()
        avx = Nothing
    End Sub
#End Region
#Region "其他商品(自赠，N件折扣价格，满捡赠)的处理过程"
    ''' <summary>
    ''' Gathers the gift partners through AddXsCxState1 and, if that succeeds, the qualifying
    ''' show-only lines. It then applies the promotion price to non-show-only lines.
    ''' </summary>
    Private Sub OtherDownSaleV2(ByVal oCx As Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sLx As String, ByVal sMode As String)
        Dim aPartner As New List(Of CxXsPartner)
        Dim sGuid As String = Guid.NewGuid.ToString()

        Dim oReturn As AddCxStateReturn = Nothing
        Dim bp As Boolean = False
        Dim sNowJustShowText As String = ""
        Dim nCanuseSl As Decimal = 0D
        Dim oLsCx1Selected As Cx1Selected = Nothing
        Dim nUseSl As Integer = 0
        Dim xsdj As Decimal = 0D
        Dim nDyz As Decimal = 0D

        '自赠
        oReturn = AddXsCxState1(aPartner, oCx, oCx1SelectEd, sGuid)
        If oReturn.dOk Then
            ' The multiple in oReturn.nUseBs comes from AddXsCxState1 and sizes the usable
            ' quantities for the qualifying lines.
            oCx.MakeCanUseSl(oReturn.nUseBs, oCx0SelectEd)
            AddXsCxFromCanSelected(aPartner, oCx, oCx0SelectEd, sGuid, True, True, oReturn)
        End If

        oReturn = Nothing
        For Each ss As CxXsPartner In aPartner
            Dim oLsXsItem As XsItemInfo = ss.Xsitem
            Dim nJg As Decimal = 0D
            Dim nJustShowSl As Decimal = 0D
            Dim xsdj2 As Decimal = CDec(oLsXsItem.Xs.xsdj.value)
            Dim xsje As Decimal = CDec(oLsXsItem.Xs.xsje.value)
            Dim zkje As Decimal = CDec(oLsXsItem.Xs.zkje.value)
            Dim nLastMoney As Decimal = 0D
            ' For show-only lines, the quantity is zero and the price stays at xsdj, so the delta
            ' is always 0.
            If ss.dJustShow Then
                nJustShowSl = 0D
                nJg = xsdj2
            Else
                nJg = oCx.GetSpnoCxJg(ss.Xsitem.Xs.spno.value)
                nJustShowSl = ss.Usesl
            End If


            '计算本商品自己不能参与的降价金额部分。
            nLastMoney = (nJg - xsdj2) * nJustShowSl
            oLsXsItem.Xs.xsje.value = xsje + nLastMoney
            '弄状态值加此进去
            Dim nCxState As New XsCxState
            nCxState.Guid = ss.sGudi
            nCxState.XsSet = Me
            nCxState.Critical = oCx
            nCxState.UseSl = ss.Usesl
            For Each sss As CxXsPartner In aPartner
                nCxState.partner.Add(sss.Xsitem)
            Next
            oLsXsItem.AddCxState(nCxState, False)
            SetCxMState(sLx, sMode, ss.dJustShow, ss.sJustShowText, oLsXsItem, ss.Usesl, xsje, 0D, 0D, 0D, nLastMoney, 0D, xsdj2, nJg, False, "", "NOCHANGE", nCxState, 0D, 0)
        Next

        aPartner.Clear()
        aPartner = Nothing

    End Sub
#End Region
    ''' <summary>
    ''' Appends a partner for each sale line whose code is in the selected list, using the smaller
    ''' of the line's usable quantity and what remains of the row. It consumes that quantity through
    ''' nUsesl. Nothing happens when oReturn is Nothing.
    ''' </summary>
    Private Sub AddXsCxFromCanSelected(ByRef oPartner As List(Of CxXsPartner), ByVal oCx As Critical, ByVal oCx0SelectEd As List(Of Cx0Selected), ByVal sGuid As String, ByVal dUseOneGuid As Boolean, ByVal dJustShow As Boolean, ByVal oReturn As AddCxStateReturn)
        If oReturn Is Nothing Then Exit Sub

        Dim nDyNowTotalUse As Decimal = 0D
        Dim nCanUseSl As Decimal = 0D
        Dim nUseSl As Decimal = 0D

        Dim oCx0Time As Cx0Selected = Nothing
        Dim nTotalOk As Decimal = 0D
        Dim nDyCxsl As Decimal = 0D

        Dim dDyHasSp As Boolean = False
        Dim nDyJustShowSl As Decimal = 0D
        For Each s As XsItemInfo In XsItems
            oCx0Time = CheckInCx0Selected(s.Xs.spno.value, oCx0SelectEd)
            If Not oCx0Time Is Nothing Then
                nDyJustShowSl = GetAllCanuseSl(s.Xs.spno.value)
                nDyCxsl = oCx0Time.nCxsl
                nCanUseSl = GetSpCanuseSl(s)
                '可以使用的数量
                If nCanUseSl >= oCx0Time.nSl - oCx0Time.nUsesl Then
                    nDyCxsl = oCx0Time.nSl - oCx0Time.nUsesl
                Else
                    nDyCxsl = nCanUseSl
                End If
                '可用的数量
                If nDyCxsl > 0 Then

                    ' Increasing nUsesl here reduces what later lines of the same selected row can
                    ' take.
                    oCx0Time.nUsesl = oCx0Time.nUsesl + nDyCxsl
                    Dim partner As New CxXsPartner
                    partner.sGudi = sGuid
                    partner.Usesl = nDyCxsl
                    partner.Xsitem = s
                    partner.dJustShow = dJustShow
                    partner.sJustShowText = oReturn.sJustShowText
                    oPartner.Add(partner)
                    nTotalOk = nTotalOk + nCanUseSl
                    If dUseOneGuid Then
                    Else
                        ' When dUseOneGuid is False, a new GUID is started for later partners
                        ' whenever the running total of usable quantity divides evenly by this
                        ' line's quantity. Example: a total of 4 with a quantity of 2 starts a new
                        ' group.
                        If (nTotalOk Mod nDyCxsl) = 0 Then sGuid = Guid.NewGuid().ToString()
                    End If

                End If

            End If
        Next

    End Sub
End Class
