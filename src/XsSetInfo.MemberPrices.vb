Option Strict Off
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports smartOneLight
Imports seaPosTableInfo

Partial Public Class XsSetInfo
    Implements System.IDisposable

    ''' <summary>
    ''' Maps a status code to a message, writes it to XsUse.DisplayText and raises
    ''' ShowVipFormFix. Every branch returns False, so this method never reports success for any
    ''' code.
    ''' </summary>
    Private Function CheckReturnOk(ByVal sSaleMode As String, ByVal sPara As String) As Boolean
        '------------------------------------------------------------------------------------------
        Select Case UCase(sPara)
            Case "FF"
                XsUse.DisplayText = "没有正常连接!"
                RaiseEvent ShowVipFormFix("VIP", "没有正常连接!!!", "", False)
                Return False
            Case "NO"
                XsUse.DisplayText = "没有找到这个会员信息"
                RaiseEvent ShowVipFormFix("VIP", "没有找到这个会员信息!!!", "", False)
                Return False
            Case "QN"
                XsUse.DisplayText = "票券状态为[N]:无效"
                RaiseEvent ShowVipFormFix("VIP", "票券状态为[N]:无效!!!", "", False)
                Return False
            Case "GQ"
                XsUse.DisplayText = "此会员信息已经[过期]"
                RaiseEvent ShowVipFormFix("VIP", "此会员信息已经[过期]!!!", "", False)
                Return False
            Case "NJ"
                XsUse.DisplayText = "此会员信息生效但【未激活】"
                RaiseEvent ShowVipFormFix("VIP", "此会员信息生效但【未激活】!!!", "", False)
                Return False
            Case "GS"
                XsUse.DisplayText = "此会员信息已经[挂失]"
                RaiseEvent ShowVipFormFix("VIP", "此会员信息已经[挂失]!!!", "", False)
                Return False
            Case "ZF"
                XsUse.DisplayText = "此会员信息已经[作废]"
                RaiseEvent ShowVipFormFix("VIP", "此会员信息已经[作废]!!!", "", False)
                Return False
            Case "TY"
                XsUse.DisplayText = "此会员信息已经[停用]"
                RaiseEvent ShowVipFormFix("VIP", "此会员信息已经[停用]!!!", "", False)
                Return False
            Case "ND"
                XsUse.DisplayText = "会员信息没有安排业务"
                RaiseEvent ShowVipFormFix("VIP", "会员信息没有安排业务!!!", "", False)
                Return False
            Case "NG"
                XsUse.DisplayText = "没有发现此会员的业务组或者业务组已过期"
                RaiseEvent ShowVipFormFix("VIP", "没有发现此会员的业务组或者业务组已过期!!!", "", False)
                Return False
            Case "NL"
                XsUse.DisplayText = "没有发现此会员的业务项目"
                RaiseEvent ShowVipFormFix("VIP", "没有发现此会员的业务项目!!!", "", False)
                Return False
            Case "X"
                XsUse.DisplayText = "VIP安全设备被停用"
                RaiseEvent ShowVipFormFix("VIP", "VIP安全设备被停用!!!", "", False)
                Return False
            Case "D"
                XsUse.DisplayText = "VIP服务器无安全验证"
                RaiseEvent ShowVipFormFix("VIP", "VIP服务器无安全验证!!!", "", False)
                Return False
            Case "NZ"
                XsUse.DisplayText = "VIP无安全上传认证!!"
                RaiseEvent ShowVipFormFix("VIP", "VIP无安全上传认证!!!", "", False)
                Return False
            Case "VE"
                XsUse.DisplayText = "安全设备读取失败!!"
                RaiseEvent ShowVipFormFix("VIP", "安全设备读取失败!!!", "", False)
                Return False
            Case "VD"
                XsUse.DisplayText = "VIP 无安全验证"
                RaiseEvent ShowVipFormFix("VIP", "VIP 无安全验证!!!", "", False)
                Return False
            ' The message names the current mode: "XS" and "JZ" get fixed mode names, and any
            ' other mode text is inserted in brackets as is, e.g. "TH" gives
            ' "处于[TH]此会员业务不能在此模式下使用".
            Case "NS"
                Select Case UCase(sSaleMode)
                    Case "XS"
                        XsUse.DisplayText = "处于[销售模式]此会员业务不能在此模式下使用"
                        RaiseEvent ShowVipFormFix("VIP", "处于[销售模式]此会员业务不能在此模式下使用", "", False)
                    Case "JZ"
                        XsUse.DisplayText = "处于[结账模式]此会员业务不能在此模式下使用"
                        RaiseEvent ShowVipFormFix("VIP", "处于[结账模式]此会员业务不能在此模式下使用", "", False)
                    Case Else
                        XsUse.DisplayText = "处于[" & sSaleMode & "]此会员业务不能在此模式下使用"
                        RaiseEvent ShowVipFormFix("VIP", "处于[" & sSaleMode & "]此会员业务不能在此模式下使用", "", False)
                End Select
                Return False
            ' An unrecognised code is raised verbatim as the message, and XsUse.DisplayText
            ' keeps its previous text.
            Case Else
                RaiseEvent ShowVipFormFix("VIP", sPara, "", False)
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Order matters: reject a card already used as a payment, validate it by flag type, then,
    ''' only in sale mode "XS", apply member prices, add package lines, and settle at once if it
    ''' is a checkout card with lines present.
    ''' </summary>
    Private Sub VipOk(ByVal sVipId As String())
        Dim sId As String
        sId = sVipId(2)
        '-------------------------------------------------------------------------------------------
        For Each oFkItem As XsfkItemInfo In XsFkItems
            If UCase(sId) = UCase(oFkItem.VipId) Then
                ShowFormFix("会员重复", "会员方式已经存在" & oFkItem.VipId & vbCrLf & "不能重复使用同一张卡", "会员重复", False)
                Return
            End If
        Next
        '-----------------------------------------------------------------------------------
        Dim sFlag As String
        ' A "W|" prefix is stripped before the type test: "W|Q123" splits into "W" and "Q123",
        ' so sFlag becomes "Q123".
        sFlag = sVipId(2)
        If UCase(Mid(sFlag, 1, 2)) = "W|" Then
            Dim sCs() As String = sFlag.Split("|"c)
            sFlag = sCs(1)
        End If
        Dim ss As String
        ' The first character picks the validator: "Q123" or "O9" go to VipQok, anything else
        ' (e.g. "8812") to VipZok.
        ss = Mid(sFlag, 1, 1)
        Dim bOk As Boolean
        bOk = False
        Select Case UCase(ss)
            Case "Q", "O"
                bOk = VipQok(sVipId)
            Case Else
                bOk = VipZok(sVipId)
        End Select
        ' Past this point only sale mode "XS" continues. Member prices and discounts are
        ' applied to the existing lines before StartLY adds package lines, so those added
        ' lines are not passed through StartSpVip here.
        If Not bOk Then Exit Sub
        '-----------------------------------------------------------------------------------
        If sVipId(0) <> "XS" Then Exit Sub
        '----------------------------------------------------------------------------------
        StartAllSpVip()
        '-----------------------------------------------------------------------------------
        StartLY()
        '------------------------------------------------------------------------------------------
        If isJZVip() And XsItems.Count > 0 Then
            ' Runs only when isJZVip is true and the sale has lines; JZMore(True) is called
            ' before JzOk.
            JZMore(True)
            JzOk()
        End If
    End Sub

    ''' <summary>
    ''' A thin wrapper over the GetCardId delegate; the delegate must be assigned first, since
    ''' invoking a Nothing delegate throws NullReferenceException.
    ''' </summary>
    Private Function GetVipId(ByVal sSaleMode As String) As String()
        Dim sVipData() As String = Nothing
        sVipData = GetCardId(sSaleMode)
        Return sVipData
    End Function
    ''' <summary>
    ''' Returns the spGroupMx2 rows whose pid equals the package item id. LyAddSp hands this
    ''' method to each LyClass so the item can list its replacement products.
    ''' </summary>
    Private Function GetChangeSPList(ByVal sTcSpId As String) As DataRow()
        Dim Rows2() As DataRow = _SaleCardItems(0).spGroupMx2.Select("pid='" & sTcSpId & "'")
        Return Rows2
    End Function
    ''' <summary>
    ''' For each business item of type "领用", "计次" or "套餐", adds that package's products as sale
    ''' lines via LyAddSp; items of any other type are skipped.
    ''' </summary>
    Private Sub StartLY()
        Dim sdata As String = ""
        Dim sValue As String = ""
        Dim bOk As Boolean = False
        ' The minimum remaining use count a card must have to claim a package.
        Dim nKc As Integer = 1
        Dim bCanLy As Boolean = False
        Dim bAddOk As Boolean = True
        Dim okAll As Boolean = True
        '-------------------------------------------------------------------------------------
        For Each oItem As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            sdata = GetVipType(oItem)
            Select Case UCase(sdata)
                Case "领用", "计次", "套餐"
                Case Else
                    Continue For
            End Select
            bCanLy = True
            ' Only cards whose Q_Z is "Z" are checked against sycs; e.g. sycs 0 is below nKc
            ' 1, so the item is skipped and a shortage message is shown. Other card kinds skip
            ' this check.
            If _SaleCardItems(0).Q_Z = "Z" Then If _SaleCardItems(0).Card.sycs.value < nKc Then bCanLy = False : XsUse.DisplayText = "卡的领用次数不足!!!"
            If bCanLy Then
                bAddOk = LyAddSp(oItem)
                If Not bAddOk Then okAll = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Wraps ChangeSp in a BeginChange/EndChange pair with mode "CHANGE". The list holds the
    ''' new product code at index 0 and the price text at index 1, and has the "DEFAULT" flag at
    ''' index 3.
    ''' </summary>
    Public Sub ChangeToOtherSp(ByVal oXsItem As XsItemInfo, ByVal changValueList As List(Of String))
        Dim SmodeString As String = "CHANGE"
        BeginChange(SmodeString)
        ChangeSp(oXsItem, changValueList)
        EndChange(SmodeString)
    End Sub
    Private Sub ChangeSp(ByVal oXsItem As XsItemInfo, ByVal changValueList As List(Of String))
        '-----------------------------------------------------------------------------------------------------------
        Dim oNewSpGetSp As GetSpClass
        ' Both a failed lookup and a failed CheckSp leave the line untouched, because the exit
        ' comes before any state is cleared.
        oNewSpGetSp = GetSp(changValueList(0))
        If oNewSpGetSp IsNot Nothing Then
            If Not CheckSp(oNewSpGetSp.dRow) Then
                oNewSpGetSp = Nothing
            End If
        End If
        If oNewSpGetSp Is Nothing Then
            Exit Sub
        End If
        '------------------------------------------------------------------------------------------------------------------------
        DelChangeSpState(oXsItem, sMode)
        '-------------------------------------------------------------------------------------------------------
        XsUse.Xssl = 1
        ' Once the old states are gone, Sc0 is overwritten from the new product row, Xs is
        ' rebuilt under "套换", and SetOldXsData snapshots the result before the package price
        ' is applied.
        RowConvertToSc0Info(oXsItem.Sc0, oNewSpGetSp.dRow)
        SetXsInfo("套换", oXsItem.Xs, oXsItem.Sc0, oNewSpGetSp, Nothing)
        oXsItem.SetOldXsData()
        '-------------------------------------------------------------------------------------------------------
        If changValueList(3) = "DEFAULT" Then
            oXsItem.NowLyclass.jg = oXsItem.NowLyclass.defaultjg
        Else
            oXsItem.NowLyclass.jg = Val(changValueList(1))
        End If
        ' MakeLyState records the gap between the package price and the rebuilt line price as
        ' a state, then XsUse.InitRow resets the input row.
        MakeLyState(oXsItem, oXsItem.NowLyclass)
        XsUse.InitRow()
    End Sub
    ''' <summary>
    ''' Removes every state from last to first so that deleting does not shift the indices still
    ''' to be visited. Each removal is undone by ReSetDelState and the line is recomputed by
    ''' SetXsValue, then the promotion list and the global-sale flag are cleared.
    ''' </summary>
    Private Sub DelChangeSpState(ByVal oXsItem As XsItemInfo, ByVal sMode As String)
        ' With no states the method returns before StateBeginAddEvent, so no begin/end event
        ' pair is raised.
        If oXsItem.State.M_State.Count <= 0 Then Exit Sub
        oXsItem.StateBeginAddEvent(sMode)
        Dim oState As M_SaleStateItem
        For I As Integer = oXsItem.State.M_State.Count - 1 To 0 Step -1
            oState = oXsItem.State.M_State(I)
            ReSetDelState(oXsItem, oState)
            oXsItem.State.DeleteMState(oState, sMode)
            SetXsValue(oXsItem)
        Next
        oXsItem.CxList.Clear()
        oXsItem.IsCanGlobalSale = False
        oXsItem.StateEndeddEvent(sMode)
    End Sub
    ''' <summary>
    ''' Returns False without adding anything for a blank package id or a missing or empty
    ''' spGroupmx. Otherwise it adds one "套餐" sale line per row whose parentid equals the
    ''' package id, and it still adds the lines when returning False for a row with ishaveson
    ''' "Y".
    ''' </summary>
    Private Function LyAddSp(ByVal oItem As VipTableInfo.Yw_ListsInfo) As Boolean
        '----------------------------------------------------------------------------------------
        Dim sTc As String
        sTc = oItem.valuemain.value
        If sTc.Trim = "" Then
            XsUse.DisplayText = "发现领用项目,但套餐号空白."
            Return False
        End If
        '------------------------------------------------------------------------------------------------------
        If _SaleCardItems(0).spGroupmx Is Nothing Then
            XsUse.DisplayText = "发现领用项目,但没有套餐设置."
            Return False
        End If
        If _SaleCardItems(0).spGroupmx.Rows.Count <= 0 Then
            XsUse.DisplayText = "没发发现套餐设置(Rows=0)."
            Return False
        End If
        Dim oLyClass As LyClass = Nothing
        ' je1 is reset and then accumulates the package total, e.g. rows priced 10 and 15
        ' leave je1 at 25.
        oItem.je1.value = 0
        Dim OK As Boolean = True
        '---------------------------------------------------------------------------------------------------
        For Each dr As DataRow In _SaleCardItems(0).spGroupmx.Select("parentid='" + oItem.valuemain.value + "'")
            oLyClass = New LyClass()
            oLyClass.TcId = sTc
            oLyClass.CardId = _SaleCardItems(0).Card.id.value
            oLyClass.YwListId = oItem.id.value
            oLyClass.spno = CStr(dr("spno"))
            oLyClass.isHaveSon = CStr(dr("ishaveson"))
            ' jg and defaultjg start equal so that ChangeSp can restore the default after a
            ' price change.
            oLyClass.jg = CDec(dr("jg"))
            oLyClass.defaultjg = CDec(dr("jg"))
            oLyClass.TcSpId = CStr(dr("id"))
            '-----------------------------------------------------------------------------------------------------------------
            oLyClass.getChangeSPList = AddressOf GetChangeSPList
            oLyClass.DgetTcJe = AddressOf getTcJe
            '-----------------------------------------------------------------------------------------------------------------
            oItem.je1.value += oLyClass.jg
            oLyClass.setVipItem(oItem)
            ' A row with sub-items is still added, but the method reports False for the whole
            ' package.
            If oLyClass.isHaveSon = "Y" Then OK = False
            AddSp("套餐", False, False, oLyClass, Nothing, True, True)
        Next
        Return OK
    End Function

    ''' <summary>
    ''' Does nothing when the line price already equals the package price. Otherwise it records
    ''' the signed difference as a VIPLY state, e.g. qty 2, xsdj 10, xsje 20 and jg 8 give NowJe
    ''' 16, a difference of -4 and note "-".
    ''' </summary>
    Private Sub MakeLyState(ByVal xsItem As XsItemInfo, ByVal oLyClass As LyClass)
        If xsItem.Xs.xsdj.value = oLyClass.jg Then Exit Sub
        Dim Dj As Decimal
        Dj = oLyClass.jg
        Dim Sl As Decimal = xsItem.Xs.xssl.value
        Dim Dj0 As Decimal = xsItem.Xs.xsdj.value
        Dim Je As Decimal = xsItem.Xs.xsje.value
        '-------------------------------------------------------------------------------------------------------------------
        Dim NowJe As Decimal = Dj * Sl
        '-------------------------------------------------------------------------------------------------------------------
        Dim IsJs As Decimal
        IsJs = 0
        '-------------------------------------------------------------------------------------------------------------------
        Dim sNote As String = "-"
        If Dj > Dj0 Then sNote = "+"
        ' The "old:new" price pair, e.g. "10:8", is stored on the LyClass for JsDp.
        oLyClass.JgList = Dj0.ToString & ":" & oLyClass.jg.ToString
        '------------------------------------------------------------------------------------------------------------------
        JsDp(XsItemState.VIPLY, sNote, NowJe - Je, xsItem, oLyClass.VipListItem, False, oLyClass, "CHANGE", False)
    End Sub


    ''' <summary>
    ''' An empty sale returns before BeginChange("NOCHANGE"), so the matching
    ''' EndChange("CHANGE") runs only when lines exist. Each line is snapshotted with
    ''' SetOldXsData before member rules change it.
    ''' </summary>
    Private Sub StartAllSpVip()
        If XsItems.Count <= 0 Then Exit Sub
        BeginChange("NOCHANGE")
        '-----------------------------------------------------------------------------------------
        For Each xsItem As XsItemInfo In XsItems
            xsItem.SetOldXsData()
            StartSpVip(xsItem)
        Next
        EndChange("CHANGE")
    End Sub

    '不能统一积分,领用,支付,代金 不能结算优惠
    Private Function VipThCanUse() As Boolean
        ' When the parameter is on, the type scan is skipped and True is returned.
        If XsUse.Para.VipThCanUse.Value Then Return True
        '----------------------------------------------------------------------------------------
        Dim sdata As String = ""
        Dim sValue As String = ""
        ' Returns False at the first item of a listed type and True when none is found,
        ' including when the list is empty.
        For Each oItem As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            sdata = GetVipType(oItem)
            Select Case UCase(sdata)
                Case "积分", "支付", "现金卡", "代金", "领用"
                Case Else
                    Continue For
            End Select
            Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' The outputs are only reset after both switches pass, so a False from those early exits
    ''' leaves the caller's values as they were. For every "积分" item, nJe sums the amount per
    ''' unit and nJf sums the points, e.g. items (0, 1) and (10, 2) give nJe 11 and nJf 3.
    ''' </summary>
    Public Function isVipJf(ByRef nJe As Decimal, ByRef nJf As Decimal) As Boolean
        '-----------------------------------------------------------------------------------------------
        If Not XsUse.VipMode Then Return False
        If Not XsUse.Para.VipUseJFTs.Value Then Return False
        '-----------------------------------------------------------------------------------------------
        Dim sdata As String = ""
        Dim sValue As String = ""
        Dim bOkVipJf As Boolean = False
        nJe = 0
        nJf = 0
        '-----------------------------------------------------------------------------------------------
        For Each oItem As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            sdata = GetVipType(oItem)
            Select Case UCase(sdata)
                Case "积分"
                Case Else
                    Continue For
            End Select
            bOkVipJf = True
            ' A unit of zero, a negative unit or non-numeric text counts as 1.
            If Val(oItem.valuefield.value) <= 0 Then
                nJe += 1
            Else
                nJe += Val(oItem.valuefield.value)
            End If
            nJf += Val(oItem.valuemain.value)
        Next
        Return bOkVipJf
    End Function
    ''' <summary>
    ''' For each business item that passes checkLXOk for this line, "价格" applies a member price
    ''' and "折扣" a discount, in list order; "积分" and other types change nothing here.
    ''' </summary>
    Private Sub StartSpVip(ByVal xsItem As XsItemInfo)
        Dim sdata As String = ""
        Dim sValue As String = ""
        For Each oItem As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            sdata = GetVipType(oItem)
            If checkLXOk(xsItem, oItem) Then
                Select Case UCase(sdata)
                    Case "积分"
                    Case "价格"
                        VipJg(oItem, XsItemState.VIPJG, xsItem)
                    Case "折扣"
                        VipZk(oItem, XsItemState.VIPZK, xsItem)
                End Select
            End If
        Next
    End Sub
    Private Sub VipJg(ByVal oItem As VipTableInfo.Yw_ListsInfo, ByVal oState As XsItemState, ByVal xsItem As XsItemInfo)
        Dim VipJgValue As Decimal
        ' A member price that is zero, negative or non-numeric leaves the line unchanged.
        VipJgValue = Val(getVipJGValue(xsItem, oItem))
        If VipJgValue <= 0 Then Exit Sub
        '----------------------------------------------------------------------------
        Dim IsHaveType As Boolean
        IsHaveType = False
        ' Unless getVipTypeDoAndNoDo allows repeats, a line that already carries this state
        ' type is skipped.
        IsHaveType = getVipTypeDoAndNoDo(oItem)
        If Not IsHaveType Then
            If checkTypeisHave(oState, xsItem) Then Exit Sub
        End If
        '----------------------------------------------------------------------------------------------
        Dim nJe As Decimal
        nJe = xsItem.Xs.xsje.value
        '---------------------------------------------------------------------------------------------
        Dim nSl As Decimal
        nSl = xsItem.Xs.xssl.value
        '--------------------------------------------------------------------------------------------
        Dim nNewJe As Decimal
        nNewJe = VipJgValue * nSl
        '--------------------------------------------------------------------------------------------
        Dim Dj0 As Decimal
        Dj0 = xsItem.Xs.xsdj.value
        '------------------------------------------------------------------------------------------
        Dim sCanUp As String
        ' The INI setting defaults to "Y". When it is not true, a member amount above the
        ' current amount is skipped.
        sCanUp = Tools.RIni(XsUse.Para.WcfParaSetupFile, "会员卡", "会员价高于零售价可以销售", "Y")
        Dim je As Decimal
        je = 0
        '-------------------------------------------------------------------------------------------
        Dim strNote As String = "-"
        If Not Tools.isTrue(sCanUp) Then
            If nNewJe > nJe Then Exit Sub
        End If
        ' je is the absolute difference and strNote carries the sign: qty 3, xsje 30 and
        ' member price 12 give 36, so je is 6 with "+"; price 8 gives 24, so je is 6 with "-".
        ' Equal amounts give "-" with 0.
        If nNewJe > nJe Then
            strNote = "+"
            je = nNewJe - nJe
        Else
            strNote = "-"
            je = nJe - nNewJe
        End If
        Dim oLyClass As New LyClass
        oLyClass.mc = "Vip价格"
        oLyClass.JgList = Dj0.ToString & ":" & VipJgValue.ToString
        oLyClass.setVipItem(oItem)
        '---------------------------------------------------------------------------------
        JsDp(oState, strNote, je, xsItem, oItem, False, oLyClass, "CHANGE", False)
    End Sub
    ''' <summary>
    ''' The discount text is parsed with Val and passed with a "-" sign; non-numeric text gives
    ''' 0. Unlike VipJg, no minimum value is checked before JsDp.
    ''' </summary>
    Private Sub VipZk(ByVal oItem As VipTableInfo.Yw_ListsInfo, ByVal oState As XsItemState, ByVal xsItem As XsItemInfo)
        Dim VipZkValue As String = ""
        Dim IsHaveType As Boolean
        IsHaveType = False
        IsHaveType = getVipTypeDoAndNoDo(oItem)
        VipZkValue = getVipZkValue(oItem)
        If Not IsHaveType Then
            If checkTypeisHave(oState, xsItem) Then Exit Sub
        End If
        JsDp(oState, "-", CDec(Val(VipZkValue)), xsItem, oItem, False, Nothing, "CHANGE", False)
    End Sub


    ''' <summary>
    ''' Delegates to Get_Adv_Jf with an empty argument.
    ''' </summary>
    Public Function getVip_Jf_Gm() As List(Of String)
        Return Get_Adv_Jf("")
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty list, when checkJfinYwList fails. The "ADV" path returns
    ''' early and leaves XsUse.VipNowJf unchanged.
    ''' </summary>
    Public Function GetVipJf() As List(Of String)
        '----------------------------------------------------------
        P_Jf_Mode = "---"
        If Not checkJfinYwList() Then Return Nothing
        If _SaleCardItems(0).Vip_Jf_Use IsNot Nothing Then
            P_Jf_Mode = "ADV"
            Return getVip_Jf_Gm()
        End If
        '-----------------------------------------------------------------------------------------------------
        Dim oList As New List(Of String)
        Dim nJe As Decimal
        Dim nMy As Decimal
        Dim nFix As Decimal = 0
        Dim ny As Decimal
        Dim bHaveZk As Boolean = False
        Dim ns As String

        nJe = 0 : nMy = 0
        '-----------------------------------------------------------------------------------------------------
        XsUse.VipNowJf = 0
        '-----------------------------------------------------------------------------------------------------
        For Each dr As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            bHaveZk = False
            nJe = 0 : nMy = 0
            ns = GetVipType(dr)
            ' Unlike StartSpVip, the type is matched without UCase.
            Select Case ns
                Case "积分"
                    '--------------------------------------------------------------------------------------------------
                    For Each sxItem As XsItemInfo In XsItems
                        If checkLXOk(sxItem, dr) Then
                            nJe += sxItem.Xs.xsje.value
                        End If
                    Next
                    '--------------------------------------------------------------------------------------------------
                    If Val(dr.valuefield.value) <= 0 Then
                        nFix = 1
                    Else
                        nFix = CDec(Val(dr.valuefield.value))
                    End If
                    '-------------------------------------------------------------------------------------------------------
                    ny = Fix(nJe / nFix)
                    nMy = ny * Val(dr.valuemain.value)
                    XsUse.VipNowJf += nMy
                    ' The per-item points and base amount are kept on the business item
                    ' itself.
                    dr.value1.value = nMy
                    dr.je1.value = nJe
                    oList.Add(nJe.ToString & ":" & nMy.ToString)

                    '---------------------------------------------------------------------------------------------------------------
                    '积分优惠
                    nJe = 0 : nMy = 0
                    ' bHaveZk is set by any discount item, even one with zkje 0, and the
                    ' discount total uses the same unit as the sale.
                    For Each oXjZk As XjZkItemInfo In XjZkItems
                        nJe += oXjZk.XjZk.zkje.value
                        bHaveZk = True
                    Next
                    '---------------------------------------------------------------------------------------------------------------
                    If bHaveZk Then
                        ny = Fix(nJe / nFix)
                        nMy = ny * Val(dr.valuemain.value)
                        ' A negative result skips the discount entry and moves on to the next
                        ' business item; discount points never add to XsUse.VipNowJf.
                        If nMy < 0 Then Continue For
                        oList.Add(nJe.ToString & ":" & nMy.ToString)
                    End If
            End Select
        Next
        '-----------------------------------------------------------------------------------------------------------------------
        Return oList
    End Function
    '-----------------------------------------------------------------------------------------------------------------------
    Private Function getVipCe() As Decimal
        ' JsSkje runs first to refresh the totals; the result is the sale total minus
        ' payments, e.g. 100 - 60 = 40 still due.
        JsSkje()
        Dim nHjje As Decimal = Hjje(XsSetInfo.HjMode.XS)
        Dim nFk As Decimal = GetFkje()
        Dim nce As Decimal = nHjje - nFk
        Return nce
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    Private Function ifCanUseVip() As Boolean
        ' Totals are refreshed before the comparison, the same way getVipCe does.
        JsSkje()
        Dim nHjje As Decimal = Hjje(XsSetInfo.HjMode.XS)
        Dim nFk As Decimal = GetFkje()
        Dim nce As Decimal = nHjje - nFk
        ' A negative total with no payments yet (a return) still allows the card.
        If nHjje < 0 Then
            If XsFkItems.Count <= 0 Then
                Return True
            End If
        End If
        ' A positive remainder allows the card; otherwise, e.g. total 100 and paid 100 give 0,
        ' the message is shown and False returned.
        If nce > 0 Then Return True
        XsUse.DisplayText = "支付金额OK"
        Return False
    End Function
    '------------------------------------------------------------------------------------------------------------------------
End Class
