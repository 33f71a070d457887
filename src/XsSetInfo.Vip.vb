Imports smartOneLight

Partial Public Class XsSetInfo

    ''' <summary>
    ''' The kind of a member business entry: its type up to the first ".", e.g. "积分" for
    ''' "积分.普通积分" and "模式" for "模式.结账模式".
    ''' </summary>
    Private Function GetVipType(ByVal oYw As VipTableInfo.Yw_ListsInfo) As String
        Return CStr(oYw.type.value).Split("."c)(0).Trim
    End Function

    ''' <summary>Whether the sale holds a member card with a 积分 entry.</summary>
    Private Function checkJfinYwList() As Boolean
        If _SaleCardItems Is Nothing OrElse _SaleCardItems.Count <= 0 Then Return False
        For Each oYw As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            If GetVipType(oYw) = "积分" Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Whether the line may take the entry. The card's Vip_Lw_Lists rows (exceptions) take their
    ''' items out of it; when Vip_Xz_Lists rows (restrictions) exist for it, only their items may
    ''' take it. A row concerns the entry whose id it names, or every entry when its id is empty.
    ''' </summary>
    Private Function checkLXOk(ByVal xsItem As XsItemInfo, ByVal oYw As VipTableInfo.Yw_ListsInfo) As Boolean
        For Each oLw As VipTableInfo.Vip_Lw_ListsInfo In _SaleCardItems(0).Vip_Lw_Lists
            If VipLxIn(oLw.id.value, oLw.spno.value, oLw.flno.value, xsItem, oYw) = 1 Then Return False
        Next
        Dim bXz As Boolean = False
        For Each oXz As VipTableInfo.Vip_Xz_ListsInfo In _SaleCardItems(0).Vip_Xz_Lists
            Select Case VipLxIn(oXz.id.value, oXz.spno.value, oXz.flno.value, xsItem, oYw)
                Case 1 : Return True
                Case 0 : bXz = True
            End Select
        Next
        Return Not bXz
    End Function

    ''' <summary>
    ''' -1 when the row concerns another entry, 1 when the line's item is in its item codes (spno)
    ''' or categories (flno, which hold their sub-categories), otherwise 0.
    ''' </summary>
    Private Function VipLxIn(ByVal sId As String, ByVal sSpno As String, ByVal sFlno As String, ByVal xsItem As XsItemInfo, ByVal oYw As VipTableInfo.Yw_ListsInfo) As Integer
        If sId <> "" AndAlso UCase(sId) <> UCase(oYw.id.value) Then Return -1
        If smartOneLight.Tools.CheckScInList(sSpno, xsItem.Sc0.spno.value) Then Return 1
        If StringHelper.check_in_Zsp(sFlno, xsItem.Sc0.flno.value) Then Return 1
        Return 0
    End Function

    ''' <summary>Whether the line already carries a state of this kind.</summary>
    Private Function checkTypeisHave(ByVal oState As XsItemState, ByVal xsItem As XsItemInfo) As Boolean
        Return xsItem.State.GetMStateById(oState) IsNot Nothing
    End Function

    ''' <summary>
    ''' The member price of the line: the item's price column that valuemain names (hyj, the
    ''' member price, when empty).
    ''' </summary>
    Private Function getVipJGValue(ByVal xsItem As XsItemInfo, ByVal oYw As VipTableInfo.Yw_ListsInfo) As String
        Dim sField As String = CStr(oYw.valuemain.value).Trim
        If sField = "" Then sField = "hyj"
        Return GetItemValue(xsItem.Sc0, sField)
    End Function

    ''' <summary>other1 "Y": the entry applies even to a line that already carries its state.</summary>
    Private Function getVipTypeDoAndNoDo(ByVal oYw As VipTableInfo.Yw_ListsInfo) As Boolean
        Return smartOneLight.Tools.isTrue(CStr(oYw.other1.value))
    End Function

    ''' <summary>The rate a 折扣 entry keeps, in percent (valuemain), e.g. "90" for 10% off.</summary>
    Private Function getVipZkValue(ByVal oYw As VipTableInfo.Yw_ListsInfo) As String
        Return CStr(oYw.valuemain.value)
    End Function

    ''' <summary>
    ''' Pays the package lines (StartLY) of each 领用/计次/套餐 entry of the card that no payment
    ''' line holds yet with one payment line of their amount, so the server takes the use off the
    ''' card at checkout.
    ''' </summary>
    Private Sub JzVipLy(ByVal oCard As XsCardItemInfo)
        For Each oYw As VipTableInfo.Yw_ListsInfo In oCard.Yw_lists
            Select Case GetVipType(oYw)
                Case "领用", "计次", "套餐"
                Case Else
                    Continue For
            End Select
            If VipInXsfk(oCard.Card.id.value, oYw.type.value) Then Continue For
            Dim bHave As Boolean = False
            Dim nJe As Decimal = 0
            For Each oXs As XsItemInfo In XsItems
                If oXs.NowLyclass Is Nothing Then Continue For
                If oXs.NowLyclass.CardId = oCard.Card.id.value And oXs.NowLyclass.YwListId = oYw.id.value Then
                    bHave = True
                    nJe += oXs.Xs.xsje.value
                End If
            Next
            If bHave Then AddVipFk(oCard, oYw, nJe)
        Next
    End Sub

    ''' <summary>
    ''' Pays what the sale still owes (getVipCe) from the card's stored value through its first
    ''' 支付/现金卡/代金 entry; the server checks the balance when VipJzSub posts it.
    ''' </summary>
    Private Sub JzVip(ByVal oCard As XsCardItemInfo)
        For Each oYw As VipTableInfo.Yw_ListsInfo In oCard.Yw_lists
            Select Case GetVipType(oYw)
                Case "支付", "现金卡", "代金"
                    If VipInXsfk(oCard.Card.id.value, oYw.type.value) Then Exit Sub
                    If ifCanUseVip() Then AddVipFk(oCard, oYw, getVipCe())
                    Exit Sub
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Adds a payment line "VIP" of nJe that carries the card with this entry only, which
    ''' VipJzSub sends to the server; the card joins JzCardItems.
    ''' </summary>
    Private Sub AddVipFk(ByVal oCard As XsCardItemInfo, ByVal oYw As VipTableInfo.Yw_ListsInfo, ByVal nJe As Decimal)
        Dim oVip As New XsCardItemInfo
        oVip.Card = oCard.Card
        oVip.Yw_Group = oCard.Yw_Group
        oVip.Q_Z = oCard.Q_Z
        oVip.AddJzYw_List(oYw)
        Dim oFk As New seaPosTableInfo.xsfkInfo
        Dim oFkItem As New XsfkItemInfo
        XsFkBeginChange("CHANGE")
        oFk.fkid.value = "VIP"
        oFk.fkfs.value = oYw.type.value
        oFk.vipsx.value = oCard.Q_Z
        oFk.vip.value = oCard.Card.id.value
        oFk.fkxx.value = oCard.Card.mc.value
        oFk.fkje.value = nJe
        SetXsFkInfo(oFk)
        oFkItem.Xsfk = oFk
        oFkItem.Vip = oVip
        XsFkItems.Add(oFkItem)
        If Not _JzCardItems.Contains(oCard) Then _JzCardItems.Add(oCard)
        RaiseEvent XsFkItemAdded(oFkItem)
        XsFkEndChange("CHANGE")
        XsUse.DisplayText = "会员卡支付" & oCard.Card.mc.value
    End Sub

End Class
