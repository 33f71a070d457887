Imports seaPosTableInfo
Imports ProcInfoClass
Imports System.Xml.Serialization
Imports ParaInfoClass
Imports CxCritical
Imports VipTableInfo
Imports WeiXinPayClass
Imports Bralalor_WEB_Api_Class
Imports PosPrint
Imports System.Drawing.Printing
Imports GetWcfDataSet
Imports ICCard_APP

Partial Public Class XsSetInfo
    Implements System.IDisposable

    '选择状态值,ADD减去，CHG 改变数量 CANCEL取消该数据

    ''' <summary>
    ''' Turns the user's first-group (Cst0) selections into partner entries, one per sale line. Each
    ''' line gets the smaller of its usable quantity and what is still unclaimed in its selection
    ''' entry. The total is capped by the multiple nUseBs that AddXsCxState1 returned, and every
    ''' line is tagged with its show-only text. Each amount taken is added to the selection entry's
    ''' nUsesl, so a later call cannot claim it again.
    ''' </summary>
    Private Sub AddXsCxState0(ByRef oPartner As List(Of CxXsPartner), _
                              ByVal oCx As Critical, _
                              ByVal oCx0SelectEd As List(Of Cx0Selected), _
                              ByVal sGuid As String, _
                              ByVal dUseOneGuid As Boolean, _
                              ByVal dJustShow As Boolean, _
                              ByVal oReturn As AddCxStateReturn)


        ' Without the result from AddXsCxState1 there is no multiple to cap against, so nothing is
        ' added.
        If oReturn Is Nothing Then Exit Sub

        Dim allUseSl As Decimal = 0
        Dim nUseSl As Decimal = 0
        Dim nSpCxSl As Decimal = 0
        Dim oCx0 As Cx0Selected = Nothing
        Dim nCxSl As Decimal = 0
        Dim nUse As Decimal = 0
        Dim allUse As Decimal = 0
        Dim dIfJustOne As Boolean = False  '是否到最大使用倍数


        ' Running total taken by earlier lines in this call. In once-only mode it is subtracted
        ' from the cap, so that all lines together use exactly the cap.
        Dim nOtherUseSl As Decimal = 0

        For Each oXs As XsItemInfo In XsItems
            ' Once-only promotions stop at the line after the one that reached the cap.
            If UCase(oCx.Cst0.isonce.value) = "Y" Then
                If dIfJustOne Then Exit For
            End If

            '检查该商品是否已经存在于选择区
            oCx0 = CheckInCx0Selected(oXs.Xs.spno.value, oCx0SelectEd)

            Dim dIfUseOtherCanUse = False

            If oCx0 IsNot Nothing Then
                nSpCxSl = oCx.GetCst0SpnoCxsl(oXs.Xs.spno.value)

                If UCase(oCx.Cst0.isonce.value) = "Y" Then
                    nUse = GetSpCanuseSl(oXs)
                    ' The once-only cap is multiple × per-item quantity × selectspz. Example:
                    ' nUseBs 2, nSpCxSl 1, selectspz 3 gives a cap of 6. Line A with 4 usable is
                    ' under the cap, so it uses 4. Line B with 8 usable reaches the cap, so it
                    ' uses 6 − 4 = 2, and the loop then ends.
                    If nUse >= oReturn.nUseBs * nSpCxSl * oCx.Cst0.selectspz.value - nOtherUseSl Then
                        nUse = oReturn.nUseBs * nSpCxSl * oCx.Cst0.selectspz.value - nOtherUseSl
                        dIfJustOne = True
                    End If

                Else
                    ' Otherwise each line's usable quantity excludes what oPartner already holds
                    ' for the same item number. The cap is applied per line, and reaching it does
                    ' not end the loop.
                    nUse = GetSpCanuseSl(oXs) - GetPartnerUseSl(oXs.Xs.spno.value, oPartner)
                    If nUse >= oReturn.nUseBs * nSpCxSl Then
                        nUse = oReturn.nUseBs * nSpCxSl
                        dIfJustOne = True
                    End If
                End If


                '检查是否超过用户选择
                Dim oCxSl As Decimal = oCx0.nSl - oCx0.nUsesl

                ' The line takes the smaller of its usable quantity and the selection's remaining
                ' quantity. A zero or negative result records nothing.
                If nUse >= oCxSl Then
                    nCxSl = oCxSl
                Else
                    If oCxSl > 0 Then
                        nCxSl = nUse
                    Else
                        nCxSl = 0
                    End If
                End If

                If nCxSl > 0 Then
                    oCx0.nUsesl += nCxSl
                    nOtherUseSl += nCxSl
                    Dim oCxP As New CxXsPartner
                    oCxP.sGudi = sGuid
                    oCxP.Usesl = nCxSl
                    oCxP.Xsitem = oXs
                    oCxP.dJustShow = dJustShow
                    oCxP.sJustShowText = oReturn.sJustShowText
                    oPartner.Add(oCxP)

                    ' nUseSl accumulates usable quantity, not the amount taken. A new Guid starts
                    ' a new group whenever the total is an exact multiple of the amount just
                    ' taken, unless dUseOneGuid keeps one Guid for all lines. Because sGuid is
                    ' passed ByVal, the new Guid affects only later entries in this call.
                    nUseSl += nUse
                    If dUseOneGuid Then GoTo noguid
                    If nUseSl Mod nCxSl = 0 Then
                        sGuid = System.Guid.NewGuid.ToString
                    End If
noguid:
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Records second-group (Cst1) lines the user selected, with the amount each one contributes.
    ''' It also returns the whole multiple count (nUseBs) and the display text that AddXsCxState0
    ''' then uses to size and label the first group.
    ''' </summary>
    Private Function AddXsCxState1(ByRef oPartner As List(Of CxXsPartner), _
                              ByVal oCx As Critical, _
                              ByVal oCx1SelectEd As List(Of Cx1Selected), _
                              ByVal sGuid As String) As AddCxStateReturn

        Dim nUseSl As Decimal = 0
        Dim nSpCxSl As Decimal = 0

        Dim oReturn As New AddCxStateReturn()

        Dim nCxSl As Decimal = 0
        Dim oCx1 As Cx1Selected = Nothing
        Dim nCanuseSl As Decimal = 0

        Dim nCxt As String = ""


        ' Both price-cut modes get the "already reduced" suffix, and the gift mode gets "already
        ' given". Any other mode leaves the suffix empty.
        Select Case UCase(oCx.GetCxMode("MODE"))
            Case "本身降价"
                nCxt = "已经降价"
            Case "其他降价"
                nCxt = "已经降价"
            Case "赠送其他"
                nCxt = "已经赠送"

        End Select


        For Each oXs As XsItemInfo In XsItems
            nCanuseSl = GetSpCanuseSl(oXs)
            ' Lines with nothing left to use are skipped before the selection is looked up.
            If nCanuseSl <= 0 Then Continue For

            oCx1 = CheckInCx1Selected(oXs.Xs.spno.value, oCx1SelectEd)
            If oCx1 Is Nothing Then Continue For
            nSpCxSl = oCx.GetCst1SpnoCxsl(oXs.Xs.spno.value)

            Dim oCanuseSl As Decimal = oCx1.nSl - oCx1.nUsesl

            ' If the line covers the whole remaining selection, it takes exactly that. Otherwise
            ' it takes all it has, but only if that reaches the per-item promotion quantity.
            ' Example: remaining 5, line has 3, per-item quantity 2, so it takes 3. With only 1 on
            ' the line it takes nothing.
            If nCanuseSl >= oCanuseSl Then
                nCxSl = oCanuseSl
            Else
                If nCanuseSl >= nSpCxSl Then
                    nCxSl = nCanuseSl
                Else
                    nCxSl = 0
                End If
                If oCanuseSl <= 0 Then
                    nCxSl = 0
                End If
            End If

            If nCxSl > 0 Then
                oCx1.nUsesl += nCxSl
                ' nCanuseSl keeps what the line has left after this claim.
                oCx1.nCanuseSl = nCanuseSl - nCxSl
                Dim oCxP As New CxXsPartner
                oCxP.sGudi = sGuid
                ' The partner carries the selection's nMoney as its unit value. ZsMeAddState0
                ' prices the line from this value.
                oCxP.nValue = oCx1.nMoney
                oCxP.Usesl = nCxSl
                oCxP.Xsitem = oXs
                oPartner.Add(oCxP)
                ' The display text is overwritten on each matching line, so the last matching line
                ' is the one shown.
                oReturn.sJustShowText = "【" + oXs.Xs.spno.value + " " + oXs.Xs.mc.value + "】" + nCxt
                ' Only whole multiples count. Example: 5 taken with nCxsl 2 adds Int(2.5) = 2.
                ' nCxsl must be nonzero, because Decimal division by zero throws.
                oReturn.nUseBs += Int(nCxSl / oCx1.nCxsl)

                oReturn.dOk = True

            End If
        Next

        Return oReturn

    End Function

    '折扣降价
    Private Sub OtherDownSale(ByVal oCx As Critical, ByVal sLx As String, ByVal sMode As String)
        ' Discount on other items. The first Cst1 line whose usable quantity covers its per-item
        ' promotion quantity becomes the discounted line. Only that one line is taken, because of
        ' Exit For. The Cst0 lines are then added as show-only partners under the same Guid, with
        ' a multiple of 1. Every line in the group then gets its amount and promotion state
        ' written.
        Dim nUseSl As Decimal = 0
        Dim listXsPartner As New List(Of CxXsPartner)
        Dim sGudi As String = System.Guid.NewGuid().ToString
        Dim dGo As Boolean = False
        Dim sJustshowtext = ""
        Dim nCanuse As Decimal = 0

        For Each oXs In XsItems
            If oCx.SpInCst1(oXs.Xs.spno.value) = False Then Continue For
            nUseSl = oCx.GetCst1SpnoCxsl(oXs.Xs.spno.value)
            nCanuse = GetSpCanuseSl(oXs)
            If nUseSl > nCanuse Then Continue For
            Dim oPartner As New CxXsPartner
            oPartner.sGudi = sGudi
            oPartner.Usesl = nUseSl
            oPartner.Xsitem = oXs
            listXsPartner.Add(oPartner)
            sJustshowtext = oXs.Xs.spno.value + " " + oXs.Xs.mc.value + " 已进行降价"
            dGo = True
            Exit For
        Next
        If dGo Then
            ' The Cst0 partners are added only when a Cst1 line qualified, so a promotion without
            ' a discounted line changes nothing.
            AddParentOther(listXsPartner, oCx, sGudi, True, True, sJustshowtext, 1)
        End If
        For Each oCxPar In listXsPartner
            Dim oCx1 As Decimal = 0
            Dim oCxSl As Decimal = 0

            Dim oItem = oCxPar.Xsitem
            Dim oxsdj As Decimal = oItem.Xs.xsdj.value
            Dim oxsje As Decimal = oItem.Xs.xsje.value
            Dim oZkje As Decimal = oItem.Xs.zkje.value
            Dim ListBs As Decimal = 0
            ' Show-only lines keep their price. Quantity 0 makes the difference 0, so xsje stays
            ' as it is.
            If oCxPar.dJustShow Then
                oCxSl = 0
                oCx1 = oxsdj
            Else
                oCx1 = oCx.GetSpnoCxJg(oCxPar.Xsitem.Xs.spno.value)
                oCxSl = oCxPar.Usesl
            End If
            ' The price difference times the quantity is added to the amount. Example: xsdj 10,
            ' promotion price 8, Usesl 2 gives −4, so xsje goes from 20 to 16.
            ListBs = (oCx1 - oxsdj) * oCxSl
            oItem.Xs.xsje.value = oxsje + ListBs


            Dim oCst As New XsCxState
            oCst.Guid = oCxPar.sGudi
            oCst.XsSet = Me
            oCst.Critical = oCx
            oCst.UseSl = oCxPar.Usesl
            ' Each line's state lists every item in the group, so all lines share the same Guid
            ' and membership.
            For Each part In listXsPartner
                oCst.partner.Add(part.Xsitem)
            Next

            oItem.AddCxState(oCst, False)

            SetCxMState(sLx, sMode, oCxPar.dJustShow, oCxPar.sJustShowText, oItem, oCxPar.Usesl, oxsje, 0, 0, 0, ListBs, 0, oxsdj, oCx1, False, "", "NOCHANGE", oCst, 0, 0)


        Next
        listXsPartner.Clear()
        listXsPartner = Nothing
    End Sub
    ''' <summary>
    ''' Adds every Cst0 line as a partner, holding back the remainder that does not make up a full
    ''' per-item set.
    ''' </summary>
    Private Sub AddParent(ByRef oPartner As List(Of CxXsPartner), _
                              ByVal oCx As Critical, _
                              ByVal sGuid As String, _
                              ByVal dUseOneGuid As Boolean, _
                              ByVal dJustShow As Boolean, _
                              ByVal sJustShowText As String)

        ' The quantity left over after full sets is worked out from the total usable quantity of
        ' the current line's item (NowXs).
        Dim alluse As Decimal = GetAllCanuseSl(NowXs.Xs.spno.value)

        Dim zs As Decimal = 0
        Dim nLeft As Decimal = alluse
        Dim nUseSl As Decimal = 0
        Dim nSpCxSl As Decimal = 0
        Dim dIfJustOne As Boolean = False  '是否到最大使用倍数
        Dim nUse As Decimal = 0
        Dim nOtherUseSl As Decimal = 0
        Dim jjs As Boolean = True
        For Each oXs As XsItemInfo In XsItems
            If oCx.SpInCst0(oXs.Xs.spno.value) Then

                nUse = GetSpCanuseSl(oXs)

                nSpCxSl = oCx.GetCst0SpnoCxsl(oXs.Xs.spno.value)
                ' A zero per-item quantity is skipped, which also avoids Mod by zero below.
                If nSpCxSl = 0 Then Continue For
                ' zs is the remainder after full sets. Once the running balance nLeft drops below
                ' it, this line and every later line gives up zs. Example: total 7 and set size 3
                ' give zs 1. Line A has 4 and nLeft becomes 3, so it uses 4. Line B has 3 and
                ' nLeft becomes 0, so it uses 2. That totals 6, which is two full sets.
                zs = alluse Mod nSpCxSl

                nLeft = nLeft - nUse

                If nLeft < zs Then
                    nUse = nUse - zs
                End If
                If nUse <= 0 Then Continue For
                Dim oPart As New CxXsPartner
                oPart.sGudi = sGuid
                oPart.Usesl = nUse
                oPart.Xsitem = oXs
                oPart.dJustShow = dJustShow
                oPart.sJustShowText = sJustShowText
                oPartner.Add(oPart)
                nUseSl += nUse
                If dUseOneGuid Then GoTo noguid
                If nUseSl Mod nSpCxSl = 0 Then
                    sGuid = System.Guid.NewGuid.ToString
                End If
noguid:
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds every Cst0 line as a partner, with its quantity capped by nUseBs × per-item quantity ×
    ''' selectspz. All entries share sGuid unless dUseOneGuid is False.
    ''' </summary>
    Private Sub AddParentOther(ByRef oPartner As List(Of CxXsPartner), _
                          ByVal oCx As Critical, _
                          ByVal sGuid As String, _
                          ByVal dUseOneGuid As Boolean, _
                          ByVal dJustShow As Boolean, _
                          ByVal sJustShowText As String, ByVal nUseBs As Integer)


        Dim nUseSl As Decimal = 0
        Dim nSpCxSl As Decimal = 0
        Dim dIfJustOne As Boolean = False  '是否到最大使用倍数
        Dim nUse As Decimal = 0
        Dim nOtherUseSl As Decimal = 0
        Dim jjs As Boolean = True
        For Each oXs As XsItemInfo In XsItems
            If oCx.SpInCst0(oXs.Xs.spno.value) Then


                nUse = GetSpCanuseSl(oXs)

                nSpCxSl = oCx.GetCst0SpnoCxsl(oXs.Xs.spno.value)

                ' Example: nUseBs 1, per-item quantity 2, selectspz 3 gives a cap of 6. A line
                ' with 10 usable records 6.
                If nUse > nUseBs * nSpCxSl * oCx.Cst0.selectspz.value Then
                    nUse = nUseBs * nSpCxSl * oCx.Cst0.selectspz.value
                End If


                ' The recorded quantity is the larger of the capped usable quantity and the
                ' per-item quantity. A line with 1 usable and a per-item quantity of 2 records 2.
                ' A line with none usable records nothing.
                If nUse > nSpCxSl Then
                    nSpCxSl = nUse
                End If
                If nUse <= 0 Then nSpCxSl = 0
                If nSpCxSl > 0 Then
                    Dim oPart As New CxXsPartner
                    oPart.sGudi = sGuid
                    oPart.Usesl = nSpCxSl
                    oPart.Xsitem = oXs
                    oPart.dJustShow = dJustShow
                    oPart.sJustShowText = sJustShowText
                    oPartner.Add(oPart)
                    nUseSl += nUse
                    If dUseOneGuid Then GoTo noguid
                    If nUseSl Mod nSpCxSl = 0 Then
                        sGuid = System.Guid.NewGuid.ToString
                    End If
                End If
            End If
noguid:
        Next


    End Sub

    ''' <summary>
    ''' Finds the first selection entry whose item number matches, ignoring case, whatever its
    ''' remaining quantity.
    ''' </summary>
    Private Function CheckInCx1SelectedNosl(ByVal sSpno As String, ByVal oCx1SelectEd As List(Of Cx1Selected)) As Cx1Selected

        For Each oCx1 As Cx1Selected In oCx1SelectEd
            If UCase(oCx1.sSpno) = UCase(sSpno) Then
                Return oCx1
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Like CheckInCx1SelectedNosl, but skips entries already fully claimed. Duplicate entries for
    ''' one item are therefore used in turn.
    ''' </summary>
    Private Function CheckInCx1Selected(ByVal sSpno As String, ByVal oCx1SelectEd As List(Of Cx1Selected)) As Cx1Selected

        For Each oCx1 As Cx1Selected In oCx1SelectEd
            If UCase(oCx1.sSpno) = UCase(sSpno) Then
                Dim oCxsl As Decimal = oCx1.nSl - oCx1.nUsesl
                If oCxsl > 0 Then
                    Return oCx1
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches only an entry whose whole selected quantity (nSl, nonzero) fits within nCanuseSl.
    ''' </summary>
    Private Function CheckInCx1SelectedZsMe(ByVal sSpno As String, ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal nCanuseSl As Decimal) As Cx1Selected

        For Each oCx1 As Cx1Selected In oCx1SelectEd
            If UCase(oCx1.sSpno) = UCase(sSpno) Then
                If nCanuseSl >= oCx1.nSl And oCx1.nSl <> 0 Then
                    Return oCx1
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' First entry for this item number, ignoring case, that still has unclaimed quantity (nSl &gt;
    ''' nUsesl).
    ''' </summary>
    Private Function CheckInCx0Selected(ByVal sSpno As String, ByVal oCx0SelectEd As List(Of Cx0Selected)) As Cx0Selected

        For Each oCx0 As Cx0Selected In oCx0SelectEd
            If UCase(oCx0.sSpno) = UCase(sSpno) Then
                Dim oCxsl As Decimal = oCx0.nSl - oCx0.nUsesl
                If oCxsl > 0 Then
                    Return oCx0
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same rule as CheckInCx1Selected, but returns Nothing when the list itself is Nothing.
    ''' </summary>
    Private Function CheckSpInZs(ByVal sSpno As String, ByVal oZsList As List(Of Cx1Selected)) As Cx1Selected

        If oZsList Is Nothing Then Return Nothing

        For Each oCx1 As Cx1Selected In oZsList
            If UCase(oCx1.sSpno) = UCase(sSpno) Then
                Dim oCxsl As Decimal = oCx1.nSl - oCx1.nUsesl
                If oCxsl > 0 Then
                    Return oCx1
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one sale-state record from the old and new values, hands it to the line's state with
    ''' sMode, and then recalculates the line. It returns the outcome from Set_MState.
    ''' </summary>
    Private Function SetCxMState(ByVal sCxLx As String, _
                             ByVal sCxMode As String, _
                             ByVal dJustShow As Boolean, _
                             ByVal sJustShowText As String, _
                             ByVal oXsItem As XsItemInfo, _
                             ByVal nUseSl As Decimal, _
                             ByVal oJe As Decimal, _
                             ByVal nJe As Decimal, _
                             ByVal oSl As Decimal, _
                             ByVal nSl As Decimal, _
                             ByVal nValue As Decimal, _
                             ByVal nZk As Decimal, _
                             ByVal oLsj As Decimal, _
                             ByVal nLsj As Decimal, _
                             ByVal dIfOnLy As Boolean, _
                             ByVal sMs As String, _
                             ByVal sMode As String, _
                             ByVal oCxState As XsCxState, _
                             ByVal nXpointSl As Decimal, _
                             ByVal nXpointIndex As Integer) As String
        Dim sResult As String = "ADD"
        Dim oSaleState As M_SaleStateItem = Nothing


        ' GLOBAL mode records a global-sale state. Every other mode records a promotion state.
        If sCxMode = "GLOBAL" Then
            oSaleState = New M_SaleStateItem(XsItemState.GloBalSale)
        Else
            oSaleState = New M_SaleStateItem(XsItemState.Cx)
        End If
        oSaleState.IfOnly = dIfOnLy
        oSaleState.CxJustShow = dJustShow
        oSaleState.CxjustShowText = sJustShowText
        oSaleState.oldJe = oJe
        oSaleState.newJe = nJe
        oSaleState.oldSl = oSl
        oSaleState.newSl = nSl
        oSaleState.oldLsj = oLsj
        oSaleState.Value = nValue
        oSaleState.ZKL = nZk
        oSaleState.XpointSl = nXpointSl
        oSaleState.XpointIndex = nXpointIndex

        oSaleState.AddMoney = 0

        ' In gift mode the new unit price is moved into AddMoney, and the recorded new price
        ' becomes 0.
        If sCxMode = "赠送" Then
            oSaleState.AddMoney = nLsj
            oSaleState.newLsj = 0
        Else
            oSaleState.newLsj = nLsj
        End If

        oSaleState.UseSl = nUseSl
        oSaleState.CxMode = sCxMode
        oSaleState.CxLx = sCxLx

        oSaleState.Ms = sMs

        oSaleState.CxState = oCxState
        ' Needs XsUse to be set, because Para.ShowYhInfo is read here.
        sResult = oXsItem.State.Set_MState(oSaleState, sMode, XsUse.Para.ShowYhInfo.Value)


        If UCase(sResult) = "CHG" Then
            oSaleState = Nothing
        End If

        ' SetXsValue runs for every outcome, so the line's values are refreshed after each state
        ' change.
        SetXsValue(oXsItem)

        Return sResult
    End Function

    ''' <summary>
    ''' Sums the quantity already assigned to partner entries for this item number, ignoring case.
    ''' The result is 0 for an empty list.
    ''' </summary>
    Private Function GetPartnerUseSl(ByVal sSpno As String, ByVal oParts As List(Of CxXsPartner)) As Decimal
        Dim nUseSl As Decimal = 0

        For Each oPart As CxXsPartner In oParts
            If UCase(oPart.Xsitem.Xs.spno.value) = UCase(sSpno) Then
                nUseSl = nUseSl + oPart.Usesl
            End If
        Next
        Return nUseSl
    End Function

    ''' <summary>
    ''' Writes the amounts and promotion state for each partner line. The new unit price comes from
    ''' the partner's nValue, which AddXsCxState1 sets.
    ''' </summary>
    Private Sub ZsMeAddState0(ByRef _Partner As List(Of CxXsPartner), ByVal oCx As Critical, ByVal sLx As String, ByVal sMode As String)
        For Each oPar In _Partner
            Dim oCx1 As Decimal = 0
            Dim oCxSl As Decimal = 0

            Dim oItem = oPar.Xsitem
            Dim oxsdj As Decimal = oItem.Xs.xsdj.value
            Dim oxsje As Decimal = oItem.Xs.xsje.value
            Dim oZkje As Decimal = oItem.Xs.zkje.value
            Dim ListBs As Decimal = 0
            Dim oldlsj As Decimal = 0
            Dim nOldValue As Decimal = oPar.nValue
            ' Show-only lines keep their amount, and their new unit price is recorded as 0.
            If oPar.dJustShow Then
                ListBs = 0
                oItem.Xs.xsje.value = oxsje
            Else
                ' Example: nValue 9, xsdj 12, Usesl 2 gives −6, which is added to xsje.
                ListBs = (oPar.nValue - oxsdj) * oPar.Usesl
                oItem.Xs.xsje.value = oxsje + ListBs
                oldlsj = oPar.nValue
            End If

            Dim oCst As New XsCxState
            oCst.Guid = oPar.sGudi
            oCst.XsSet = Me
            oCst.Critical = oCx
            oCst.UseSl = oPar.Usesl
            For Each part In _Partner
                oCst.partner.Add(part.Xsitem)
            Next

            oItem.AddCxState(oCst, False)


            SetCxMState(sLx, sMode, oPar.dJustShow, oPar.sJustShowText, oItem, oPar.Usesl, oxsje, 0, 0, 0, ListBs, 0, oxsdj, oldlsj, False, "", "NOCHANGE", oCst, 0, 0)

        Next

    End Sub
    ''' <summary>
    ''' Turns the remaining first-group selections into partner entries for a gift. Each line takes
    ''' the smaller of its usable quantity and its selection's remaining quantity, and the claim is
    ''' added to nUsesl. The label shows the amount in multiples of the entry's per-item quantity.
    ''' </summary>
    Private Sub ZsMeAddXsCxFromCanSelected(ByRef oPartner As List(Of CxXsPartner), _
                              ByVal oCx As Critical, _
                              ByVal oCx0SelectEd As List(Of Cx0Selected), _
                              ByVal sGuid As String, _
                              ByVal dUseOneGuid As Boolean, _
                              ByVal dJustShow As Boolean, _
                              ByVal sJustShowText As String)


        Dim allUseSl As Decimal = 0
        Dim nUseSl As Decimal = 0
        Dim nSpCxSl As Decimal = 0
        Dim oCx0 As Cx0Selected = Nothing
        Dim nCxSl As Decimal = 0
        Dim nUse As Decimal = 0 '可用数量
        Dim allUse As Decimal = 0
        Dim dIfJustOne As Boolean = False  '是否到最大使用倍数


        Dim nOtherUseSl As Decimal = 0

        For Each oXs As XsItemInfo In XsItems


            '检查该商品检查该商品是否在选择区，及选择数量
            oCx0 = CheckInCx0Selected(oXs.Xs.spno.value, oCx0SelectEd)


            If oCx0 IsNot Nothing Then

                allUse = GetAllCanuseSl(oXs.Xs.spno.value)

                Dim axCx As Decimal = oCx0.nCxsl

                nCxSl = axCx

                nUse = GetSpCanuseSl(oXs)

                ' Taking the smaller of the two means a claim never exceeds the selection or the
                ' line's usable quantity.
                If nUse >= oCx0.nSl - oCx0.nUsesl Then
                    nCxSl = oCx0.nSl - oCx0.nUsesl
                Else
                    nCxSl = nUse
                End If

                If nCxSl > 0 Then
                    oCx0.nUsesl += nCxSl

                    Dim oCxP As New CxXsPartner
                    oCxP.dUse = False
                    oCxP.sGudi = sGuid
                    oCxP.Usesl = nCxSl
                    oCxP.Xsitem = oXs
                    oCxP.dJustShow = dJustShow
                    ' Example: 4 taken with nCxsl 2 shows "2", and 3 shows "1.5". A zero nCxsl
                    ' throws on the division.
                    oCxP.sJustShowText = "可赠送:" + (nCxSl / axCx).ToString
                    oPartner.Add(oCxP)

                    ' The Guid rotation here follows the same rule as AddXsCxState0, including the
                    ' ByVal sGuid.
                    nUseSl += nUse
                    If dUseOneGuid Then GoTo noguid
                    If nUseSl Mod nCxSl = 0 Then
                        sGuid = System.Guid.NewGuid.ToString
                    End If
noguid:
                End If
            End If
        Next

    End Sub

End Class
