Imports smartOneLight.Tools
Imports IxdeTro.XsItemInfo
Imports System.Xml.Serialization
Imports CxClass
Imports ParaClass
Imports CxCritical
Imports ProcClass
Imports iceInterface
Imports cx_app.cxApp
Imports IxdeTro.XsSetInfo

Partial Public Class XsSetInfo
    Implements IDisposable


#Region " Fields "


#End Region

#Region " Events "

#End Region

#Region "Ɇʼ"


#End Region


#Region " ׷ֶ "
    ''' <summary>
    ''' Resets the sale in stages and logs each stage. dClearCard also clears the sale and
    ''' settlement card lists and VIP mode. dclearXS decides whether listeners hear about the
    ''' reset. Any exception is logged and shown, and the steps not yet run are skipped.
    ''' </summary>
    Public Sub ClearMe(Optional ByVal dClearCard As Boolean = True, Optional ByVal dclearXS As Boolean = True)
        Try
            WriteString("xsfkitems clear befor")
            Me.XsFkItems.Clear()
            WriteString("xsfkitems clear late")
            WriteString("xsItems clear  before")
            Me.XsItems.Clear()
            WriteString("xsItems clear  late")
            ' With dClearCard False, SaleCardItems and VIP mode survive, but JzCardItems is
            ' still cleared further down.
            If dClearCard Then
                WriteString("SaleCardItems clear  before")
                Me.SaleCardItems.Clear()
                Me.JzCardItems.Clear()
                WriteString("SaleCardItems clear  late")
                Me.XsUse.VipMode = False

            End If
            WriteString("Xs_IC_Card clear  before")
            ' Card data and IC-card mode are always reset, even when card items are kept.
            Xs_IC_Card = Nothing
            WriteString("Xs_IC_Card clear  late")
            XsUse.IC_Card_Mode = False
            WriteString("show_ICCardInfo clear  before")
            XsUse.show_ICCardInfo(Nothing)
            WriteString("show_ICCardInfo clear  late")
            WriteString("me.Nowxs=Nothing")
            Me.NowXs = Nothing

            WriteString("me.JzCardClear")
            Me.JzCardItems.Clear()
            WriteString("me.XjZkItems.clear")
            Me.XjZkItems.Clear()
            WriteString("me.Critical.clear")
            Me.Critical.Clear()
            WriteString("me.GlobalSale.clear")
            Me.GlobalSale.Clear()
            Me.XjOk = False

            WriteString("me.UseTable.rows.Clear")
            ' AcceptChanges after the row clear leaves the usage table with no pending row
            ' states.
            Me.UseTable.Rows.Clear()
            Me.UseTable.AcceptChanges()
            WriteString("me.XsMode=UiMode.SaleMode")
            ' The screen modes go back to their starting values before any event fires, so
            ' handlers see a fresh sale.
            Me.XsMode = XsSetInfo.UiMode.SaleMode
            WriteString("me.rightMode=_RightMode.Para")
            Me.RightMode = _RightMode.Para
            If dclearXS Then
                RaiseEvent _ClearMe("ALL")
                Me.EndChange("CHANGE")
            End If
            ' Vouchers are cancelled last, after all sale lists are empty.
            If Not Vou_Item Is Nothing Then
                Vouchers_Canc_PL()
                Vou_Item.clearMe()


            End If
        Catch ex As Exception
            WriteError(ex, "")
            ShowErr(ex, "")
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' Runs when a delete finds no current item. It writes three log entries: items with their
    ''' quantities, discounts and states; cash-discount lines; and payment lines. Then it clears
    ''' the whole sale, card data included.
    ''' </summary>
    Private Sub XsNowIsNothingError()
        smartOneLight.Tools.WriteError("Delete Sp NowXs isnot nothing !!", "Log")
        Dim s1 As String = ""
        s1 &= "XsItems.Count=" & Me.XsItems.Count.ToString() & vbCrLf
        For Each xs As XsItemInfo In Me.XsItems
            s1 += xs.Xs.spno.value + " " + xs.Xs.longmc.value + vbCrLf
            s1 &= "Xssl:" & xs.Xs.xssl.value.ToString() & "Xszk:" & xs.Xs.zkje.value.ToString() & vbCrLf
            For Each m As M_SaleStateItem In xs.State.M_State
                s1 &= m.CxjustShowText.ToString() & " " & m.Ms.ToString() & " " & m.CxLx.ToString() & " " & m.CxMode.ToString() & vbCrLf

            Next
        Next
        smartOneLight.Tools.WriteError(s1, "Log")
        s1 = ""
        s1 &= "XjZkItems.count=" & Me.XjZkItems.Count.ToString() & vbCrLf
        For Each xj As XjZkItemInfo In Me.XjZkItems
            s1 &= "Zkje:" & xj.XjZk.zkje.ToString() & "Xsdj:" & xj.XjZk.xsdj.ToString()
            s1 &= "MC:" & xj.XjZk.mc.ToString() & "longmc:" & xj.XjZk.longmc.ToString() & "Dw:" & xj.XjZk.dw.ToString()
        Next
        smartOneLight.Tools.WriteError(s1, "Log")
        s1 = ""
        s1 &= "XsFk.count=" & Me.XsFkItems.Count.ToString() & vbCrLf
        For Each xf As XsfkItemInfo In Me.XsFkItems
            s1 &= xf.Xsfk.fkfs.ToString() & " " & xf.Xsfk.fkid.ToString() & " " & xf.Xsfk.fkje.ToString() & " " & xf.Xsfk.fkxx.ToString()

        Next
        smartOneLight.Tools.WriteError(s1, "Log")
        ' The full reset includes the card, so after this the sale starts from nothing.
        ClearMe(True, True)

    End Sub
    ''' <summary>
    ''' Undoes every state on every item whose cstTime_Id equals sId, then recalculates each
    ''' item.
    ''' </summary>
    Private Sub DeleteALLCstTime(ByVal sId As String)
        Dim oSaleState As M_SaleStateItem = Nothing
        Try
            For Each xs As XsItemInfo In Me.XsItems
                ' The loop runs backward because DeleteMState removes entries, and indices not
                ' yet visited must stay valid.
                For i As Integer = xs.State.M_State.Count - 1 To 0 Step -1
                    oSaleState = xs.State.M_State(i)
                    If oSaleState.cstTime_Id = sId Then
                        ' The effect of the state is reversed before it leaves the list,
                        ' because ReSetDelState gets the state object itself.
                        ReSetDelState(xs, oSaleState)
                        xs.State.DeleteMState(oSaleState, "NOCHANGE")
                    End If
                Next
                ' Each item is recalculated once, after all of its matching states are gone.
                SetXsValue(xs)
            Next
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Cancels in steps. With no items, it only drops card or VIP info and resets. Otherwise it
    ''' asks for the cancel password and works on NowXs: if it has states, only the last one
    ''' added is undone; if not, and dDelSp is True, the whole item is removed.
    ''' </summary>
    Public Sub DeleteSp(ByVal sMode As String, Optional ByVal dDelSp As Boolean = True)
        ' Quantity input goes back to 1 before the guard, so it is reset even when the call
        ' returns at once.
        XsUse.Xssl = 1
        
        ' Returns when another delete is still running; the outer call restores the flag in
        ' its Finally.
        If _isDelOk = False Then
            Exit Sub
        End If
        Dim OkCancelMode As Boolean = False
        Try
            _isDelOk = False


            ' With an empty sale, an active VIP card is cancelled and logged as a cancellation
            ' with amount 0. The sale is then fully reset, and no password is asked.
            If NoXs() Then
                Xs_IC_Card = Nothing
                If XsUse.VipMode Then
                    XsUse.VipMode = False
                    SaleCardItems.Clear()

                    XsUse.DisplayText = "取消会员卡信息!"
                    Make_Xs_Canc("取消会员信息", "取消当前的会员信息", 0)

                Else

                    XsUse.DisplayText = "无商品可以取消!"


                End If
                ClearMe(True, True)
                Exit Sub


            End If

            ' The password is checked against the Scancel setting; a refusal leaves the sale
            ' unchanged and starts no change.
            OkCancelMode = GetPasswordIfOk(XsUse.Para.Scancel.Value, "输入取消销售的密码")
            If OkCancelMode = False Then

                Exit Sub
            End If
            ' BeginChange runs only after the password passes, and each exit after it either
            ' ends the change or resets the sale.
            BeginChange(sMode)
            Me.XjOk = False

            ' A missing current item at this point leads to the diagnostic dump, which clears
            ' the whole sale.
            If NowXs Is Nothing Then
                XsNowIsNothingError()
                Exit Sub
            End If
            Dim MState As M_SaleStateItem
            ' The state undone is the last one in M_State. For example, with a member price
            ' and then a promotion on the item, one call undoes the promotion, and a second
            ' call undoes the member price.
            If Me.NowXs.State.M_State.Count <> 0 Then
                MState = Me.NowXs.State.M_State(Me.NowXs.State.M_State.Count - 1)
                NowXs.StateBeginAddEvent(sMode)
                XsUse.DisplayText = "取消状态:" & MState.Ms
                Make_Xs_Canc("取消状态", MState.Ms, MState.Value)
                Me.ReSetDelState(NowXs, MState)
                ' Promotion states go to RemoveCxState, which may also change partner items. A
                ' timed state with cstTime_Id removes that time group from every item in the
                ' sale.
                If MState.Id = XsItemState.Cx Then

                    Me.RemoveCxState(MState)
                Else
                    If NowXs.cstTime_Id <> "" Then
                        DeleteALLCstTime(NowXs.cstTime_Id)
                    Else
                        Me.NowXs.State.DeleteMState(MState, sMode)
                    End If
                End If
                SetXsValue(NowXs)
                Say("取消!", 1)
                NowXs.StateEndeddEvent(sMode)
                EndChange(sMode)
                Exit Sub

            End If
            ' With dDelSp False and no state to undo, nothing is removed, but XsItemDeleted
            ' and EndChange still run.
            If dDelSp Then
                XsUse.DisplayText = "取消:" + NowXs.Xs.spno.value + " " + NowXs.Xs.longmc.value
                Make_Xs_Canc("取消销售", NowXs.Xs.spno.value + " " + NowXs.Xs.longmc.value, NowXs.Xs.xsje.value)
                ' The counts are reversed before the item leaves the list. For example, with
                ' xssl 3, MakeCxSl gets -3 for that item code.
                DelUseSl(NowXs.Xs.spno.value, NowXs.Xs.xssl.value)
                Me._Critical.MakeCxSl(Me.NowXs.Xs.spno.value, 0 - Me.NowXs.Xs.xssl.value, Me.UseTable, True)
                Me._GlobalSale.DelGlobal(Me.NowXs)
                XsItems.Remove(NowXs)
                Say("取消:" + NowXs.Xs.longmc.value, 1)
                ' Removing the last item resets the sale but keeps card items. Because
                ' ClearMe(False, …) does not touch SaleCardItems, an active VIP card is
                ' dropped here.
                If XsItems.Count <= 0 Then
                    ClearMe(False, True)
                    If XsUse.VipMode Then
                        XsUse.VipMode = False
                        SaleCardItems.Clear()
                    Else

                    End If

                End If


            End If
            RaiseEvent XsItemDeleted(sMode)

            EndChange("CHANGE")
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message + " 查找!!")

        Finally
            ' Runs after every Exit Sub inside the Try as well, so an early return does not
            ' lock out later deletes.
            _isDelOk = True
        End Try
    End Sub
    ''' <summary>
    ''' Picks how far a promotion cancel reaches, from the promotion mode of the state. The
    ''' three modes of the first case may cover later items, the second mode covers all
    ''' partners, the gift mode may remove gift items, and any other mode removes only this
    ''' promotion instance by Guid.
    ''' </summary>
    Private Sub RemoveCxState(ByVal MState As M_SaleStateItem)
        Dim sMode As String = MState.CxMode
        Select Case UCase(sMode)
            Case "第N个降价", "够数变金额", "本身降价"
                Me.DeleteALLCxState(MState, sMode)
                Exit Sub
            Case "够数全降价"
                Me.DeleteALLCxStateAll(MState, sMode)
                Exit Sub
            Case "赠送"
                Me.DeleteCxStateZs(MState)
                Exit Sub
            Case Else
                Me.DeleteOneCxState(MState)
                Exit Sub

        End Select
    End Sub
    ''' <summary>
    ''' Checks whether any item after NowXs in the sale still refers to the same mode. If one
    ''' does, the mode is removed from all partners; if none does, only from NowXs.
    ''' </summary>
    Private Sub DeleteALLCxState(ByVal MState As M_SaleStateItem, ByVal sId As String)
        ' Only items after NowXs are searched. For example, with 5 items and NowXs at index 2,
        ' indexes 3 and 4 are checked; if NowXs is last, the loop does not run.
        Dim index As Integer = Me.XsItems.IndexOf(Me.NowXs) + 1
        Dim bFind As Boolean = False
        Do While index <= Me.XsItems.Count - 1
            If Me.XsItems(index).GetXpointotherIfExists(sId) Then
                bFind = True
                Exit Do


            End If
            index += 1
        Loop
        If bFind Then
            DeleteALLCxStateAll(MState, sId)
        Else
            DeleteALLCxStateOne(MState, sId)
        End If


    End Sub
    ''' <summary>
    ''' Removes from NowXs every promotion state whose mode equals sId, ignoring case. The match
    ''' is by mode, not Guid, so two promotions of the same mode on the item both go.
    ''' </summary>
    Private Sub DeleteALLCxStateOne(ByVal MState As M_SaleStateItem, ByVal sId As String)
        Dim oCxState As XsCxState = MState.CxState

        ' MState.CxState serves only as a guard here; with no promotion object nothing is
        ' removed.
        If oCxState Is Nothing Then Exit Sub
        Dim oSaleState As M_SaleStateItem = Nothing
        Dim oXsItem As XsItemInfo = NowXs
        Try
            For i As Integer = oXsItem.State.M_State.Count - 1 To 0 Step -1
                oSaleState = oXsItem.State.M_State(i)
                If oSaleState.CxState Is Nothing = False Then
                    If UCase(oSaleState.CxMode) = UCase(sId) Then
                        ReSetDelState(oXsItem, oSaleState)
                        oXsItem.RemoveCxState(oSaleState.CxState)
                        oXsItem.State.DeleteMState(oSaleState, "NOCHANGE")
                    End If

                End If
                ' Recalculation runs on every pass of the loop, so the item value is refreshed
                ' after each removal.
                SetXsValue(oXsItem)

            Next

        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Like DeleteALLCxStateOne, but applied to every partner item of the promotion,
    ''' recalculating each partner once.
    ''' </summary>
    Private Sub DeleteALLCxStateAll(ByVal MState As M_SaleStateItem, ByVal sId As String)
        Dim oCxState As XsCxState = MState.CxState

        If oCxState Is Nothing Then Exit Sub
        Dim oSaleState As M_SaleStateItem = Nothing

        Try
            For Each NOXS As XsItemInfo In oCxState.partner
                For i As Integer = NOXS.State.M_State.Count - 1 To 0 Step -1
                    oSaleState = NOXS.State.M_State(i)
                    If oSaleState.CxState Is Nothing = False Then
                        If UCase(oSaleState.CxMode) = UCase(sId) Then
                            ReSetDelState(NOXS, oSaleState)
                            NOXS.RemoveCxState(oSaleState.CxState)
                            NOXS.State.DeleteMState(oSaleState, "NOCHANGE")
                        End If

                    End If
                Next
                SetXsValue(NOXS)


            Next
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Removes only the states of this exact promotion instance, matched by Guid, from every
    ''' partner item; other promotions of the same mode stay.
    ''' </summary>
    Private Sub DeleteOneCxState(ByVal MState As M_SaleStateItem)
        Dim oCxState As XsCxState = MState.CxState
        If oCxState Is Nothing Then Exit Sub
        Dim oSaleState As M_SaleStateItem = Nothing

        Dim isMe As XsItemInfo = Nothing
        Try
            For Each xs As XsItemInfo In oCxState.partner
                For i As Integer = xs.State.M_State.Count - 1 To 0 Step -1

                    oSaleState = xs.State.M_State(i)
                    If oSaleState.CxState Is Nothing = False Then
                        If oSaleState.CxState.Guid = oCxState.Guid Then
                            ReSetDelState(xs, oSaleState)
                            xs.RemoveCxState(oSaleState.CxState)
                            xs.State.DeleteMState(oSaleState, "NOCHANGE")
                        End If

                    End If
                Next
                SetXsValue(xs)

            Next
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' When the current item is itself the gift, only it is removed. Otherwise the promotion is
    ''' cancelled on all partners, and all gift partners are dropped.
    ''' </summary>
    Private Sub DeleteCxStateZs(ByVal MState As M_SaleStateItem)
        If NowXs._isZs Then
            Me.DeleteCxStateZsOne(MState)
        Else
            Me.DeleteCxStateZsALL(MState)
        End If

    End Sub
    ''' <summary>
    ''' Clears the promotion from the gift item and takes it out of every partner list that
    ''' still holds it. It then raises the event, returns its usage quantity, and removes it
    ''' from the sale.
    ''' </summary>
    Private Sub DeleteCxStateZsOne(ByVal MState As M_SaleStateItem)
        Dim oCxState As XsCxState = MState.CxState

        If oCxState Is Nothing Then Exit Sub
        Dim oSaleState As M_SaleStateItem = Nothing
        Dim oXsDelete As XsItemInfo = Nothing
        Dim NOXS As XsItemInfo = Nothing

        Try
            NOXS = NowXs
            For i As Integer = NOXS.State.M_State.Count - 1 To 0 Step -1
                oSaleState = NOXS.State.M_State(i)
                If oSaleState.CxState Is Nothing = False Then
                    If oSaleState.CxState.Guid = oCxState.Guid Then
                        ReSetDelState(NOXS, oSaleState)
                        NOXS.RemoveCxState(oSaleState.CxState)
                        NOXS.State.DeleteMState(oSaleState, "NOCHANGE")

                    End If

                End If
                SetXsValue(NOXS)
            Next
            ' Partner states that hold any promotion are scanned, and the gift is removed from
            ' their partner lists so none refers to an item no longer in the sale.
            For i As Integer = oCxState.partner.Count - 1 To 0 Step -1
                For ii As Integer = oCxState.partner(i).State.M_State.Count - 1 To 0 Step -1

                    oSaleState = oCxState.partner(i).State.M_State(ii)
                    If oSaleState.CxState Is Nothing = False Then
                        If oSaleState.CxState.partner Is Nothing = False Then
                            oSaleState.CxState.partner.Remove(NOXS)
                        End If


                    End If
                Next
            Next
            ' The event fires before the removal, so handlers see the gift item while it is
            ' still in XsItems.
            oXsDelete = NOXS
            RaiseEvent XsOtherItemDeleted(oXsDelete, "NOCHANGE")
            DelUseSl(oXsDelete.Xs.spno.value, oXsDelete.Xs.xssl.value)

            XsItems.Remove(oXsDelete)
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Cancels this promotion on each partner. Partners marked as gifts are also removed from
    ''' the sale and from the partner list; the other partners stay at their recalculated value.
    ''' </summary>
    Private Sub DeleteCxStateZsALL(ByVal MState As M_SaleStateItem)
        Dim oCxState As XsCxState = MState.CxState
        If oCxState Is Nothing Then Exit Sub
        Dim oSaleState As M_SaleStateItem = Nothing
        Dim isME As XsItemInfo = Nothing
        Dim oXsDelete As XsItemInfo = Nothing
        Try
            ' The loop runs backward because RemoveAt(i) shortens the partner list during the
            ' loop.
            For i As Integer = oCxState.partner.Count - 1 To 0 Step -1
                isME = oCxState.partner(i)
                For ii As Integer = isME.State.M_State.Count - 1 To 0 Step -1
                    oSaleState = isME.State.M_State(ii)
                    If oSaleState.CxState Is Nothing = False Then
                        If oSaleState.CxState.Guid = oCxState.Guid Then

                            ReSetDelState(isME, oSaleState)
                            isME.RemoveCxState(oSaleState.CxState)
                            isME.State.DeleteMState(oSaleState, "NOCHANGE")
                        End If

                    End If
                Next
                SetXsValue(isME)
                If isME._isZs Then
                    oXsDelete = isME
                    RaiseEvent XsOtherItemDeleted(oXsDelete, "NOCHANGE")
                    DelUseSl(oXsDelete.Xs.spno.value, oXsDelete.Xs.xssl.value)
                    XsItems.Remove(oXsDelete)
                    oCxState.partner.RemoveAt(i)

                End If
            Next
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes states from oXs by Id. When isNotList is False, oSaveState lists the Ids to
    ''' keep. When it is True, it lists the Ids to remove. Returns before BeginChange when the
    ''' item has no states or the sale is empty.
    ''' </summary>
    Public Sub DeleteAllState(ByVal oXs As XsItemInfo, ByVal sMode As String, ByVal oSaveState() As XsItemState, ByVal isNotList As Boolean)
        If oXs.State.M_State.Count <= 0 Then Exit Sub
        If NoXs() Then Exit Sub
        BeginChange(sMode)
        Me.XjOk = False

        Dim MState As M_SaleStateItem

        For i As Integer = oXs.State.M_State.Count - 1 To 0 Step -1
            ' Trace: with isNotList False a state is removed unless its Id is listed; with
            ' isNotList True it is removed only if listed.
            Dim bDel As Boolean = Not isNotList
            MState = oXs.State.M_State(i)
            If Not oSaveState Is Nothing Then
                For Each sms As XsItemState In oSaveState
                    If sms = MState.Id Then
                        bDel = isNotList
                        Exit For
                    End If
                Next
                ' ReSetDelState runs only when oSaveState is given; with Nothing, the removal
                ' below happens without it.
                If bDel Then ReSetDelState(oXs, MState)
            End If
        Next
        ' Both list calls get the same filter, so they act on the same Ids that were reset
        ' above.
        oXs.State.ClearMState(oSaveState, isNotList)
        oXs.State.DeleteAllMState(oSaveState, isNotList)

        SetXsValue(oXs)
        EndChange(sMode)
    End Sub
    ''' <summary>
    ''' Appends one line to a fixed local text file in the system default encoding, opening and
    ''' closing the file on each call.
    ''' </summary>
    Private Sub WFile(ByVal sString As String)

        Dim MyFileInfo As New System.IO.StreamWriter("c:\1.txt", True, System.Text.Encoding.Default)
        MyFileInfo.WriteLine(sString)
        MyFileInfo.Close()
        MyFileInfo = Nothing
    End Sub


End Class
