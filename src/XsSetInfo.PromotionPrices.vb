Imports ICCard_APP.CardTypeFactory.ICMessage
Imports IxdeTro.SalesPublicClass
Imports IxdeTro.GetPubData
Imports Microsoft.VisualBasic.Strings
Imports DbFactory.DataBase.IBM_DB2.DB2_Database
Imports IxdeTro.XuniClass
Imports IxdeTro.XjZkClass
Imports CxCritical
Imports seaPosTableInfo
Imports ParaInfoClass
Imports IxdeTro.ItemAddClass
Imports IxdeTro.CxFunClass
Imports IxdeTro.XsFkClass
Imports IxdeTro.LoadClass
Imports IxdeTro.SaveClass
Imports IxdeTro.AccessDbFunClass
Imports IxdeTro.CxPublicClass
Imports IxdeTro.CreateTableClass
Imports ProcInfoClass
Imports ProcInfoClass.Cpdm0
Imports IxdeTro.XsStateClass
Imports CxCritical.Criticals
Imports Esc_Print


''' <summary>
''' 销售活动类
''' </summary>
''' <remarks></remarks>
Partial Public Class XsSetInfo
    Implements IDisposable


    ''' <summary>
    ''' Both wrappers only forward to BeginChange and EndChange, so callers must pair them the same
    ''' way.
    ''' </summary>
    Sub BeginGlobalChange(sMode As String)
        Call BeginChange(sMode)
    End Sub
    Sub EndGlobalChange(sMode As String)
        Call EndChange(sMode)
    End Sub
    ''' <summary>
    ''' Adds a placeholder discount line with zero amounts, linked to the promotion, which MakeZkCx
    ''' later fills when the promotion is applied.
    ''' </summary>
    Sub AddGlobalItem(oGlobalSaleItem As GlobalSaleItem)
        '销售折扣行
        Call XjZkBeginChange()

        Dim nXjZk As New XjZkItemInfo
        Call SetXjInfo(nXjZk.XjZk, False)
        nXjZk.XjZk.spno.value = XsItemState.GloBalSale
        Dim sLongmc As String = ""
        sLongmc = oGlobalSaleItem.CstA0.spz.value
        ' For the payment-method mode the long name is spz alone; otherwise it is the mode with
        ' spz in brackets, so mode "折扣" and spz "A" give "折扣(A)".
        If oGlobalSaleItem.CstA0.cxmode.value = "支付方式" Then
            nXjZk.XjZk.longmc.value = sLongmc
        Else
            nXjZk.XjZk.longmc.value = oGlobalSaleItem.CstA0.cxmode.value + "(" + sLongmc + ")"
        End If


        ' The short name shows the threshold je with two decimals, so je 100 gives "(够100.00)促销".
        nXjZk.XjZk.mc.value = "(够" & Format(oGlobalSaleItem.CstA0.je.value, "###0.00") & ")促销"

        nXjZk.XjZk.zkje.value = 0
        nXjZk.XjZk.xsje.value = 0
        ' DelGlobalItem, MakeZkCx and ClearExistsGlobal find this line by comparing this reference
        ' with Is, so matching is by object identity, not by id.
        nXjZk.oGlobalSale = oGlobalSaleItem
        Me.XjZkItems.Add(nXjZk)

        Call XjZkEndChange("ADD", nXjZk)
    End Sub
    Sub DelGlobalItem(oGlobalSaleItem As GlobalSaleItem)
        ' Only the first line linked to this promotion is removed, and nothing happens when none
        ' is found.
        Dim oLinq = From z In XjZkItems Where z.oGlobalSale Is oGlobalSaleItem
        If oLinq.Count > 0 Then
            Dim nXjZk As XjZkItemInfo = oLinq(0)
            Call XjZkBeginChange()
            ' The event fires before the removal, so listeners still find the line in XjZkItems.
            RaiseEvent EXjZkBeginDeleteed(nXjZk, "DELETE")
            XjZkItems.Remove(nXjZk)
            Call XjZkEndChange("DELETED", nXjZk)
        End If

    End Sub
    ''' <summary>
    ''' Each selected entry's GlobalId is matched against the id of the promotions in
    ''' _GlobalSale.Items, and unmatched entries are skipped; earlier GLOBAL states are not removed
    ''' here, which is ClearExistsGlobal's job.
    ''' </summary>
    Sub StartCx(oCxList As List(Of CanSelectInfo))
        If oCxList Is Nothing Then Exit Sub
        Dim sCxMode As String = ""
        Dim oFirstGlobalSaleItem As GlobalSaleItem = Nothing
        ' The per-line work in the loop runs between these begin calls and the matching "CHANGE"
        ' end calls after it.
        Call BeginChange("CHANGE")
        Call AllStateBeginChange("NOCHANGE")
        Call AllStateBeginDelete("NOCHANGE")
        ' Emptied first so that ZsItem lists only the gifts added in this run.
        Me._GlobalSale.ZsItem.Clear()
        For Each ff In oCxList
            sCxMode = ff.GlobalId
            Dim oFind = From z In Me._GlobalSale.Items Where z.id = sCxMode
            If oFind.Count > 0 Then
                oFirstGlobalSaleItem = oFind(0)
                Call AddCxState(oFirstGlobalSaleItem, ff)
            End If
        Next
        Call AllStateEndChange("CHANGE")
        Call AllStateEndDelete("CHANGE")
        Call EndChange("CHANGE")
    End Sub
    ''' <summary>
    ''' GlobalType is "mode" or "mode:value", so "改变价格:会员价" gives mode "改变价格" and value "会员价"; a
    ''' string with more than one colon is taken whole as the mode, and unknown modes do nothing.
    ''' </summary>
    Private Sub AddCxState(oGItem As GlobalSaleItem, oCanCx As CanSelectInfo)
        If oGItem Is Nothing Then Exit Sub
        Dim mStatic As String = ""
        Dim mTypeValue As String = ""
        Dim sType() As String = oCanCx.GlobalType.Split(":")
        If sType.Length = 2 Then
            mStatic = sType(0)
            mTypeValue = sType(1)
        Else
            mStatic = oCanCx.GlobalType
            mTypeValue = ""
        End If

        Select Case UCase(mStatic)
            Case "赠送"
                Call AddZsCx(oCanCx)

            ' Both modes go through MakeZkCx, which tells them apart by the mode text.
            Case "折扣", "金额优惠"
                '进行销售行折扣
                Call MakeZkCx(oGItem, oCanCx.nMoney, mStatic, oCanCx.Tjje, oCanCx.useTjje)
            Case "改变价格"
                Call ChangeJg(oGItem, mTypeValue)
        End Select
    End Sub
    ''' <summary>
    ''' Adds nCxsl units of the gift item through the normal add path, then charges nMoney per unit
    ''' and records the change as a GLOBAL state.
    ''' </summary>
    Private Sub AddZsCx(oCanCx As CanSelectInfo)
        If oCanCx Is Nothing Then Exit Sub
        If oCanCx.nCxsl <= 0 Then Exit Sub
        Try
            Me.XsUse.Text = oCanCx.sSpno
            Me.XsUse.SetAutoSl(oCanCx.nCxsl)
            Me.AddSp("赠送", False, True, Nothing, Nothing, False, True)

            ' If AddSp left no current line, no state or gift entry is recorded.
            If Me.NowXs Is Nothing Then Exit Sub
            Dim oXsJe As Decimal = Me.NowXs.Xs.xsje.value
            Me.NowXs.Xs.xsje.value = oCanCx.nMoney * oCanCx.nCxsl
            ' The recorded difference is the new amount minus the old, so nMoney 0, nCxsl 2 and an
            ' old xsje of 20 give 0 and -20.
            Call SetCxMState("赠送", "GLOBAL", False, "", Me.NowXs, 0, oXsJe, 0, 0, 0, oCanCx.nMoney * oCanCx.nCxsl - oXsJe, 0, 0, 0, False, "", "NOCHANGE", Nothing, 0, 0)
            ' Recording the gift here lets ClearExistsGlobal remove it later.
            Me._GlobalSale.ZsItem.Add(Me.NowXs)
        Catch ex As Exception
            ' The catch does not remove a line AddSp already added.
            Call WriteError(ex, "")
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Nothing happens unless AddGlobalItem has already created a discount line for this promotion;
    ''' for the amount mode nJeZk goes into both zkje and xsje, and for the discount mode it goes
    ''' into xsdj with the threshold data, leaving zkje and xsje unchanged.
    ''' </summary>
    Private Sub MakeZkCx(oGItem As GlobalSaleItem, nJeZk As Decimal, sCxBz As String, nTjje As Decimal, sUseTjje As String)

        Dim oLinq = From z In Me.XjZkItems Where z.oGlobalSale Is oGItem
        If oLinq.Count > 0 Then
            Call XjZkBeginChange()
            Dim nXjZk As XjZkItemInfo = oLinq(0)
            If UCase(sCxBz) = "金额优惠" Then
                nXjZk.XjZk.zkje.value = nJeZk
                nXjZk.XjZk.xsje.value = nJeZk
            Else
                nXjZk.XjZk.xsdj.value = nJeZk
                nXjZk.XjZk.spgg.value = sCxBz
                nXjZk.XjZk.zksm.value = oGItem.CstA0.cxmode.value
                nXjZk.XjZk.dcje1.value = nTjje
                nXjZk.XjZk.dcsm1.value = sUseTjje
            End If
            Call XjZkEndChange("CHG", nXjZk)
        End If
    End Sub
    Private Sub ChangeJg(oGitem As GlobalSaleItem, sJgBz As String)
        If oGitem Is Nothing Then Exit Sub
        If sJgBz.Trim = "" Then Exit Sub
        ' Only lines marked as able to take a whole-order sale and having a positive amount
        ' qualify.
        Dim oLinq = From oXs In oGitem.oXsList Where oXs.IsCanGlobalSale And oXs.Xs.xsje.value > 0
        If oLinq.Count > 0 Then
            Dim nOldPrice As Decimal = 0
            Dim NewPrice As Decimal = 0
            For Each oXsC In oLinq
                ' The old unit price is derived from the line total, so xsje 30 and xssl 3 give
                ' 10; a new price of 8 is applied, while 12 or 0 is skipped.
                nOldPrice = oXsC.Xs.xsje.value / oXsC.Xs.xssl.value
                NewPrice = GetCxJg(oXsC, sJgBz)
                If NewPrice > 0 AndAlso nOldPrice > NewPrice Then
                    AddCxJg(oXsC, NewPrice, nOldPrice, sJgBz)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' nOldJg arrives as a String and is converted to Decimal; the line amount falls by (new minus
    ''' old) times quantity, so new 8, old 10 and quantity 3 give -6 and xsje 30 becomes 24.
    ''' </summary>
    Private Sub AddCxJg(oXsItem As XsItemInfo, nNewJg As Decimal, nOldJg As String, sJgBz As String)
        Dim nSj As Decimal = nNewJg
        Dim nSl As Decimal = oXsItem.Xs.xssl.value
        Dim nJg As Decimal = nOldJg
        Dim nXsje As Decimal = oXsItem.Xs.xsje.value
        Dim nZkje As Decimal = oXsItem.Xs.zkje.value
        '记录一下总折扣
        Dim nYszk As Decimal = 0

        nYszk = (nSj - nJg) * nSl
        oXsItem.Xs.xsje.value = nXsje + nYszk
        Try
            ' The pre-change amount and both prices are stored in the state so the change can
            ' later be undone.
            Call SetCxMState(sJgBz, "GLOBAL", False, "", oXsItem, 0, nXsje, 0, 0, 0, nYszk, 0, nJg, nSj, False, "", "NOCHANGE", Nothing, 0, 0)

        Catch ex As Exception
            Call WriteError(ex, "")
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' sJgBz is "kind" or "kind=value"; wholesale, member and distribution prices are used only
    ''' when positive, and a price version looks up the value part. The result is 0 when nothing
    ''' applies or the item is Nothing, which ChangeJg treats as no change.
    ''' </summary>
    Private Function GetCxJg(oXsItem As XsItemInfo, sJgBz As String) As Decimal
        If oXsItem Is Nothing Then Exit Function
        Dim nJg As Decimal = 0
        Dim sStatic As String = ""
        Dim sValue As String = ""
        Dim sValues() As String = sJgBz.Split("=")
        If sValues.Length = 2 Then
            sStatic = sValues(0)
            sValue = sValues(1)
        Else
            sStatic = sJgBz
            sValue = ""
        End If
        Select Case UCase(sStatic)
            Case "批发价"
                If oXsItem.Sc0.pfj.value > 0 Then nJg = oXsItem.Sc0.pfj.value
            Case "会员价"
                If oXsItem.Sc0.hyj.value > 0 Then nJg = oXsItem.Sc0.hyj.value
            Case "配送价"
                If oXsItem.Sc0.psj.value > 0 Then nJg = oXsItem.Sc0.psj.value
            Case "价格版本"
                '价格版本ID
                nJg = GetJgVer(oXsItem.Xs.spno.value, sValue)
        End Select
        GetCxJg = nJg
    End Function
    Private Function GetJgVer(sSpno As String, sJgVerId As String) As Decimal
        Try
            ' Returns 0 for a blank id, a missing table, no matching row, a DBNull lsj or any
            ' error; otherwise it returns the first matching row's lsj.
            If sJgVerId.Trim = "" Then Return 0
            If CheckTableHave("JgVer") = False Then Return 0
            Dim oLinq = From oRow In OffSet.Tables("JgVer").Rows Where oRow("spno") = sSpno And oRow("verid") = sJgVerId
            If oLinq.Count > 0 Then
                Return IIf(IsDBNull(oLinq(0)("lsj")), 0, oLinq(0)("lsj"))
            Else
                Return 0
            End If
        Catch ex As Exception
            Call WriteError(ex, "")
            MsgBox(ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Undoes every applied whole-order promotion: GLOBAL states on qualifying lines, the amounts
    ''' on discount lines and the added gift lines.
    ''' </summary>
    Private Sub ClearExistsGlobal()
        Call BeginChange("CHANGE")
        Call AllStateBeginChange("NOCHANGE")
        Call AllStateBeginDelete("NOCHANGE")
        For Each oGlobalsale As GlobalSaleItem In _GlobalSale.Items
            For Each oXsItem In oGlobalsale.oXsList
                ' Runs backwards because states are deleted from M_State inside the loop;
                ' ReSetDelState runs before each delete, and SetXsValue recalculates the line
                ' afterwards.
                For iC As Integer = oXsItem.State.M_State.Count - 1 To 0 Step -1
                    Dim oMState = oXsItem.State.M_State(iC)
                    If UCase(oMState.CxMode) = "GLOBAL" Then
                        Call ReSetDelState(oXsItem, oMState)
                        oXsItem.State.DeleteMState(oMState, "NOCHANGE")
                        Call SetXsValue(oXsItem)
                    End If
                Next
            Next
        Next
        ' Only zkje, xsje, xsdj and spgg are reset; the line stays in place so that a later
        ' MakeZkCx can fill it again.
        For Each onXjZk As XjZkItemInfo In XjZkItems
            If onXjZk.oGlobalSale Is Nothing = False Then
                onXjZk.XjZk.zkje.value = 0
                onXjZk.XjZk.xsje.value = 0
                onXjZk.XjZk.xsdj.value = 0
                onXjZk.XjZk.spgg.value = ""
            End If
        Next
        For Each oZs As XsItemInfo In _GlobalSale.ZsItem
            ' Every state on a gift line is removed, whatever its mode, before the line leaves
            ' XsItems and _GlobalSale.
            For iC As Integer = oZs.State.M_State.Count - 1 To 0 Step -1
                Dim oMState = oZs.State.M_State(iC)
                oZs.State.DeleteMState(oMState, "NOCHANGE")
            Next
            XsItems.Remove(oZs)
            Call _GlobalSale.DelGlobal(oZs)
            RaiseEvent XsItemDeleted("NOCHANGE")
        Next
        ' Cleared after the loop rather than inside it, because the loop enumerates this list.
        Me._GlobalSale.ZsItem.Clear()
        Call AllStateEndChange("CHANGE")
        Call AllStateEndDelete("CHANGE")
        Call EndChange("CHANGE")
    End Sub
    ''' <summary>
    ''' Shares each selected entry's remaining quantity across matching sale lines. Because nUsesl
    ''' grows as lines use it, later lines see less; the return carries the partner records' usage
    ''' count, the text of the last matched line and whether anything was used.
    ''' </summary>
    Private Function ZsMeAddXsCxState1(ByRef oPartner As List(Of CxXsPartner), ByVal oCx As CxCritical.Critical, ByVal oCx1SelectEd As List(Of Cx1Selected), ByVal sGuid As String) As AddCxStateReturn
        Dim oRet As New AddCxStateReturn

        Dim nCxsl As Decimal = 0 '促销基本量
        Dim oCx1 As Cx1Selected = Nothing
        Dim sEndShowText As String = ""
        Dim sCxMode As String = oCx.GetCxMode("MODE")
        '记录实际上还可以使用的数量
        Dim nYesCanuseNums As Decimal = 0
        Dim nYesCanSl As Decimal = 0
        Select Case UCase(sCxMode)
            ' Only this mode sets the suffix; other modes leave the display text ending after the
            ' item name.
            Case "赠送本身"
                sEndShowText = "已经赠送"
        End Select

        For Each ff In XsItems
            nYesCanuseNums = GetSpCanuseSl(ff)
            oCx1 = Me.CheckInCx1SelectedZsMe(ff.Xs.spno.value, oCx1SelectEd, nYesCanuseNums)
            If Not (oCx1 Is Nothing) Then
                nCxsl = oCx.GetCst1SpnoCxsl(ff.Xs.spno.value)
                nYesCanSl = GetSpCanuseSl(ff)

                ' The line uses the smaller of the entry's remainder and its own usable quantity,
                ' so nSl 5 and nUsesl 2 leave 3; a line with 2 usable then takes 2, and one with 4
                ' usable takes 3.
                Dim nCxshengyuSl As Decimal = oCx1.nSl - oCx1.nUsesl
                '真正可用的数量
                If nYesCanSl >= nCxshengyuSl Then
                    nCxsl = nCxshengyuSl
                Else
                    If nCxshengyuSl > 0 Then
                        nCxsl = nYesCanSl
                    Else
                        nCxsl = 0
                    End If
                End If
                If nCxsl > 0 Then
                    oCx1.nUsesl += nCxsl
                    Dim oPart As New CxXsPartner
                    oPart.sGudi = sGuid
                    oPart.nValue = oCx1.nMoney
                    oPart.Usesl = nCxsl
                    oPart.Xsitem = ff
                    oPartner.Add(oPart)
                    oRet.sJustShowText = "【" + ff.Xs.spno.value + " " + ff.Xs.mc.value + "】" + sEndShowText
                    ' The usage count rises by whole multiples of the entry's base quantity, so
                    ' using 3 with a base of 2 adds 1.
                    oRet.nUseBs += Int(nCxsl / oCx1.nCxsl)
                    oRet.dOk = True
                End If
            End If
        Next

        ZsMeAddXsCxState1 = oRet
    End Function
End Class
