Imports DbFactory

Imports smartOneLight.Tools


Imports System.Text

Imports seaPosTableInfo
Imports System.Data.SqlClient
Imports MicrocodeShared.MicrocodeStrIoClass

Public Class GlobalSaleS
    Public Event StartCx(ByVal oCxList As List(Of seaPosTableInfo.CanSelectInfo))
    Public GetGlobalSelect As D_GetGlobalSelect = Nothing

    ''' <summary>
    ''' Mode string handed to every item's makeGlobalTj in JsGlobalTj, so changing it before
    ''' GlobalJz changes how each promotion's conditions are worked out.
    ''' </summary>
    Public P_NowJzMode As String = "XJJZ"
    ''' <summary>
    ''' Custom product-group table filled by SetCxSpGroupDataTableV2; CheckInUserGroup queries it,
    ''' so it must be set before any "USER" or "自定义组" rule is checked.
    ''' </summary>
    Dim dCxSpGroup As DataTable = Nothing
    ''' <summary>
    ''' Runs the settlement: conditions first, then grouping, then one best item per group, then the
    ''' cashier's choices are built and sent out through StartCx.
    ''' </summary>
    Sub GlobalJz()
        Dim oJzItems As New List(Of GlobalSaleItem)
        oJzItems.Clear()

        ' Runs before grouping, so every item's conditions are worked out with P_NowJzMode before
        ' IsCx and OldValue are read below.
        JsGlobalTj() '计算所有满足的组合
        MakeGroup() '将满足的组合归类
        For Each oG As GlobalGroup In _JzGroup
            If oG.Items.Count > 0 Then
                ' Among the items flagged IsCx in one group, the one with the highest OldValue
                ' comes first. With values 30 and 50 the 50 item is kept, and the rest of that
                ' group is dropped.
                Dim result = From oGs As GlobalSaleItem In oG.Items Where oGs.IsCx Order By oGs.OldValue Descending '取特价的还是
                If result.Count > 0 Then
                    oJzItems.Add(result(0))
                End If
            End If
        Next
        '全局只针对一组的 产生大活动（配置方便，而不是最优所以要开始行循环）
        Dim oCanSelect As New List(Of CanSelectInfo)
        Dim oS As List(Of CanSelectInfo) = Nothing
        oCanSelect.Clear()
        For Each oG As GlobalSaleItem In oJzItems
            ' Items that need a cashier decision go to the host through GetGlobalSelect; the
            ' others get their choices built directly from their detail rows.
            If CheckIfShowSelect(oG) Then

                GetMulti(oCanSelect, oG) '得到所有的组合  不过要检查下赠送数量已经赠送的数量   
            Else
                GetSingle(oCanSelect, oG)
            End If
        Next
        ' The event fires only when at least one choice exists, so a sale with no usable promotion
        ' raises nothing.
        If oCanSelect.Count > 0 Then
            RaiseEvent StartCx(oCanSelect)
        End If
    End Sub
    ''' <summary>
    ''' Adds nothing when no GetGlobalSelect delegate is attached or it returns Nothing. The
    ''' returned list is emptied once its entries are copied.
    ''' </summary>
    Private Sub GetMulti(ByRef oCanSelect As List(Of CanSelectInfo), ByVal oG As GlobalSaleItem)
        Dim oCxs As List(Of CanSelectInfo) = Nothing
        If GetGlobalSelect IsNot Nothing Then
            oCxs = GetGlobalSelect(oG)
            If (oCxs Is Nothing) = False Then
                For Each oM As CanSelectInfo In oCxs
                    oCanSelect.Add(oM)
                Next
                oCxs.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one choice per comma-separated entry in each detail row's spz, after leaving out the
    ''' exclusion and inclusion rows, which only decide whether a line qualifies.
    ''' </summary>
    Private Sub GetSingle(ByRef oCanSelect As List(Of CanSelectInfo), ByVal oG As GlobalSaleItem)

        Dim result As CanSelectInfo = Nothing
        Dim result2 = From oCsta1 As csta1Info In oG.CstA1 Where UCase(oCsta1.typename.value) <> "例外:LW" And UCase(oCsta1.typename.value) <> "包含:BH"


        Dim nZsl As Decimal = 0
        Dim strs() As String
        Dim sCxSpno As String = ""
        For Each oCsta1 As csta1Info In result2 '选未确定的 先按最简单方式  后面用完善
            strs = oCsta1.spz.value.ToString.Split(",")
            For Each Str1 As String In strs
                If UCase(oCsta1.typename.value) = "赠送:赠送" Then
                    ' Only gift rows fill the quantity and product number, using GetCxPv with "*"
                    ' as the separator.
                    GetCxPv(Str1, nZsl, sCxSpno, "*")
                End If
                result = New CanSelectInfo
                result.GlobalType = oCsta1.typename.value
                result.GlobalId = oG.CstA0.id.value
                result.nCxsl = nZsl

                result.nMoney = oCsta1.je.value
                result.sSpno = sCxSpno
                ' The choice keeps the row's other1 flag together with the item's TjXsJe total, so
                ' later code can tell whether the condition amount applies.
                result.useTjje = oCsta1.other1.value
                result.Tjje = oG.TjXsJe

                oCanSelect.Add(result)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Only the first detail row with a positive je decides the result: "N" in ifmustselect gives
    ''' False, any other value gives True. When no row adds money the result is False.
    ''' </summary>
    Function GetIfHaveAddMoney(ByVal ocsta1 As List(Of csta1Info)) As Boolean
        For Each oC1 As csta1Info In ocsta1
            If oC1.je.value > 0 Then
                If oC1.ifmustselect.value = "N" Then '加钱的必选
                    Return False
                End If
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True means a choice list from the host is needed. Example: selectrow 1 with two detail rows
    ''' gives True at once.
    ''' </summary>
    Private Function CheckIfShowSelect(ByVal oG As GlobalSaleItem) As Boolean
        '检查设置是否行 no
        If oG.GetRowsCsta1 > oG.CstA0.selectrow.value Then '设置的no行 跟商品的行数要一样
            Return True
        End If
        '检查是否有加钱
        If GetIfHaveAddMoney(oG.CstA1) Then
            Return True
        End If
        ' When the selectable quantity already covers every product number, nothing is left to
        ' choose, so GetSingle is enough.
        If oG.GetSumCst1SelectNum >= oG.GetCountCst1Spno Then '赠送的数量大于总可以选的量

            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds _JzGroup from scratch. Each item joins the first existing group that matches it, or
    ''' starts a new group that is added after the item goes in.
    ''' </summary>
    Sub MakeGroup()
        Dim oGroup As GlobalGroup = Nothing '得到活动组
        Dim bNew As Boolean = False

        _JzGroup.Clear()

        For Each oItem As GlobalSaleItem In _items
            bNew = False
            oGroup = CheckInGroup(oItem)
            If oGroup Is Nothing Then
                oGroup = New GlobalGroup
                bNew = True
            End If
            oGroup.Items.Add(oItem)

            If bNew Then
                _JzGroup.Add(oGroup)
            End If
        Next

    End Sub

    Private Function CheckInGroup(ByVal oItem As GlobalSaleItem) As GlobalGroup

        ' Items of type "数量+单价" always get a group of their own and are never merged.
        Select Case UCase(oItem.CstA0.tjtype.value)

            Case "数量+单价"
                Return Nothing '本身就是单品的不用检查是否和其他组合
        End Select
        For Each oG As GlobalGroup In _JzGroup
            ' A match needs the same spz, cxmode and tjtype, compared case-insensitively. Two
            ' promotions that agree on all three land in one group, and GlobalJz then keeps only
            ' one of them.
            Dim loGJZ = From oHave As GlobalSaleItem In oG.Items Where UCase(oHave.CstA0.spz.value) = UCase(oItem.CstA0.spz.value) _
            And UCase(oHave.CstA0.cxmode.value) = UCase(oItem.CstA0.cxmode.value) _
            And UCase(oHave.CstA0.tjtype.value) = UCase(oItem.CstA0.tjtype.value) Order By oItem.CstA0.je.value Descending
            If loGJZ.Count > 0 Then
                Return oG
            End If

        Next

        Return Nothing

    End Function

    Private Sub JsGlobalTj()
        For Each oitem As GlobalSaleItem In _items
            oitem.makeGlobalTj(P_NowJzMode) '计算实际全局条件  但是还没计算金额

        Next
    End Sub
    ''' <summary>
    ''' Returns a positive number when y's OldValue is larger, so sorting with it puts higher
    ''' OldValue first.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer
        Dim oitemx As GlobalSaleItem = CType(x, GlobalSaleItem)
        Dim oitemy As GlobalSaleItem = CType(y, GlobalSaleItem)
        Return Val(oitemy.OldValue).CompareTo(Val(oitemx.OldValue))
    End Function

    ''' <summary>
    ''' Active promotions that at least one sale line has matched. Each one keeps the list of sale
    ''' lines it covers.
    ''' </summary>
    Private _items As New List(Of GlobalSaleItem)
    Private _JzGroup As New List(Of GlobalGroup)
    Private _ZsItem As New List(Of XsItemInfo)

    Public Event E_AddGlobalItem(ByVal oGlobalSaleItem As GlobalSaleItem)
    Public Event E_DelGlobalItem(ByVal oGlobalSaleItem As GlobalSaleItem)
    Public Event E_EndChange(ByVal sMode As String)
    Public Event E_BeginChange(ByVal sMode As String)
    ''' <summary>
    ''' T0 holds promotion header rows and T1 their detail rows. Both come from SetDataTableV2, and
    ''' CheckShowGlobal does nothing until both are set.
    ''' </summary>
    Dim T0 As DataTable = Nothing
    Dim T1 As DataTable = Nothing

    ''' <summary>
    ''' The database handle passed to each GlobalSaleItem through SetSpTab when it is created or
    ''' loaded, so it must be set beforehand.
    ''' </summary>
    Dim Acc As DbFactory.DbFactory

    Public Sub SetDataTable(ByVal oAcc As DbFactory.DbFactory)
        Acc = Nothing
        Acc = oAcc
    End Sub

    Public Function SetDataTableV2(ByVal dTab1 As DataTable, ByVal dTab2 As DataTable) As Boolean

        Try
            T0 = Nothing
            T1 = Nothing
            T0 = dTab1
            T1 = dTab2

            Return True
        Catch ex As Exception
            XsSetInfo.WriteError(ex, "")
            Return False
        End Try

    End Function
    Public GetXsIndex As D_GetXsIndex = Nothing

    Public Delegate Function D_GetXsIndex(ByVal oXsItem As XsItemInfo) As Integer
    Public Delegate Function D_GetGlobalSelect(ByVal oCxs As GlobalSaleItem) As List(Of CanSelectInfo)
    ''' <summary>
    ''' Called for one sale line. It attaches the line to every promotion whose header and detail
    ''' rules it meets, creating the promotion item the first time it matches.
    ''' </summary>
    Public Sub CheckShowGlobal(ByVal oXsItem As XsItemInfo, ByVal dHave_Vip As Boolean)
        If T0 Is Nothing Then Return
        If T1 Is Nothing Then Return

        Dim result As GlobalSaleItem = Nothing
        Dim ZbtabID As String
        Dim sVip As String = ""
        ZbtabID = ""
        Dim bChange As Boolean = False
        '1 检查是满足单头的条件
        Dim sDate As String = Format(Date.Now, "yyyy-MM-dd")
        Dim oZH() As DataRow = Nothing
        Dim oZM() As DataRow = Nothing
        ' The dates are yyyy-MM-dd strings, so comparing them as text keeps them in calendar
        ' order.
        oZH = T0.Select("ny1<='" & sDate & "' and ny2>='" & sDate & "'")


        Dim result2 = From Orow As DataRow In oZH Where Check(Orow, oXsItem)

        For Each Orow As DataRow In result2
            sVip = getPropertyValue_User(Orow("other1").ToString, "VIP", ",", "=", "")
            ' Headers whose other1 property has VIP=Y are skipped unless the sale has a VIP.
            If UCase(sVip) = "Y" And dHave_Vip = False Then Continue For '不是VIP的不能加入
            ZbtabID = Orow("id").ToString
            result = CheckCstA0Have(Orow) '是否已经存在
            oZM = T1.Select("id='" & ZbtabID & "'")
            Dim result3 = From oH As DataRow In oZM Where oH("id") = ZbtabID
            If result3.Count > 0 Then

                ' Detail rules decide whether this product is excluded or included before it is
                ' attached.
                If CheckMxs(result3, oXsItem) Then '检查行条件 true 表明符合
                    If result Is Nothing Then '没有的话 加入行 
                        AddItem(Orow, result3, oXsItem)
                        bChange = True
                    Else
                        ' Adding a line to an existing promotion sets no change flag, so
                        ' E_EndChange fires only when a new promotion item was created.
                        result.AddXs(oXsItem)
                    End If

                End If
            End If
        Next
        If bChange Then

            RaiseEvent E_EndChange("CHANGE")
        End If

    End Sub
    ''' <summary>
    ''' Empties each item's detail and sale-line lists and each group's item list, then the
    ''' collections themselves, including ZsItem.
    ''' </summary>
    Sub Clear()
        For Each oItem As GlobalSaleItem In _items
            oItem.CstA1.Clear()
            oItem.oXsList.Clear()
        Next
        For Each oItem As GlobalGroup In _JzGroup
            oItem.Items.Clear()
        Next
        _JzGroup.Clear()
        _items.Clear()
        _ZsItem.Clear()
    End Sub
    Sub DelGlobal(ByVal oxsitem As XsItemInfo)


        Dim oGlobalItem As GlobalSaleItem = Nothing, bChange As Boolean = False

        ' Runs backwards so that removing an item does not shift the ones still to be visited.
        For n As Integer = _items.Count - 1 To 0 Step -1
            oGlobalItem = _items(n)
            oGlobalItem.RemoveXs(oxsitem)
            ' A promotion left with no sale lines is announced through E_DelGlobalItem and then
            ' dropped.
            If oGlobalItem.oXsList.Count <= 0 Then
                bChange = True
                RaiseEvent E_DelGlobalItem(oGlobalItem)
                _items.Remove(oGlobalItem)
            End If

        Next
        If bChange Then
            RaiseEvent E_EndChange("CHANGE")
        End If

    End Sub
    ''' <summary>
    ''' Builds the promotion from its header row and all its detail rows, attaches the first sale
    ''' line, stores it and announces it through E_AddGlobalItem.
    ''' </summary>
    Private Sub AddItem(ByVal dRow As DataRow, ByVal dMxRow As Object, ByVal oXsItem As XsItemInfo)
        Dim oGlobalSaleItem As New GlobalSaleItem
        oGlobalSaleItem.Parent = Me
        oGlobalSaleItem.SetSpTab(Acc)
        oGlobalSaleItem.CstA0.Convert(dRow)
        For Each drowM As DataRow In dMxRow
            Dim ocsta1 As New csta1Info

            ocsta1.Convert(drowM)
            oGlobalSaleItem.CstA1.Add(ocsta1)
        Next
        oGlobalSaleItem.AddXs(oXsItem)

        _items.Add(oGlobalSaleItem)

        RaiseEvent E_AddGlobalItem(oGlobalSaleItem)
    End Sub
    Private Function CheckCstA0Have(ByVal dRow As DataRow) As GlobalSaleItem
        ' Looks up an existing promotion by header id, so the same header never produces two
        ' items.
        Dim result = From oH As GlobalSaleItem In _items Where oH.CstA0.id.value = dRow("id")
        If result.Count > 0 Then
            Return result(0) '已经有的话
        End If
        Return Nothing '没有生成新的
    End Function


    Private Function Check(ByVal oRow As DataRow, ByVal oXsItem As XsItemInfo) As Boolean
        Dim sDate As String = Format(Date.Now, "yyyy-MM-dd")
        Dim sTime As String = Format(TimeOfDay, "HH:mm:ss")

        ' Date and time limits are all compared as text. The HH:mm:ss format keeps times in clock
        ' order, so a 09:00:00–21:00:00 window accepts 12:30:00.
        If oRow("Ny1").ToString <= sDate And oRow("Ny2").ToString >= sDate And oRow("time1").ToString <= sTime And oRow("time2").ToString >= sTime Then

            ' The sale line's sc value must pass the header's no1 list before the product scope in
            ' cxmode/spz is checked.
            If CheckStrInList(oRow("no1").ToString, oXsItem.Xs.sc.value, 4) = True Then
                Return IfInList(oRow("cxmode").ToString, oRow("spz").ToString, oXsItem)
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Any exclusion hit rejects the line, and any inclusion hit accepts it. With no hit the result
    ''' depends on which rule kinds exist: only exclusions gives True, any inclusion gives False,
    ''' and no rules at all gives True.
    ''' </summary>
    Private Function CheckMxs(ByVal oMxRow As Object, ByVal oXsItem As XsItemInfo) As Boolean
        Dim result As Boolean = False
        Dim bHaveLz As Boolean = False
        Dim bHaveBh As Boolean = False
        For Each orow As DataRow In oMxRow
            If UCase(orow("typename").ToString) = "例外:LW" Then
                bHaveLz = True
                result = IfInList(orow("idsp").ToString, GetS.CVT(orow("lw").ToString), oXsItem)
                If result Then
                    Return False
                End If
            End If

        Next

        For Each orow As DataRow In oMxRow
            If UCase(orow("typename").ToString) = "包含:BH" Then
                bHaveBh = True
                result = IfInList(orow("idsp").ToString, GetS.CVT(orow("lw").ToString), oXsItem)
                If result Then
                    Return True
                End If
            End If

        Next

        If bHaveLz = False And bHaveBh = True Then Return False '如果没有例外  有有包含 只作包含文 
        If bHaveLz = True And bHaveBh = False Then Return True
        If bHaveLz = True And bHaveBh = True Then Return False
        If bHaveLz = False And bHaveBh = False Then Return True
        Return False
    End Function

    ''' <summary>
    ''' sId picks which field of the sale line is matched against the comma-separated list. Unknown
    ''' selectors give False.
    ''' </summary>
    Private Function IfInList(ByVal sId As String, ByVal sListString As String, ByVal oXsItem As XsItemInfo) As Boolean
        Dim oListLw As List(Of String) = StringToList(sListString, ",") '只限于逗号分割

        Select Case UCase(sId)
            Case "SP", "商品"
                Return CheckStrInList(oListLw, oXsItem.Xs.spno.value)
            Case "FL", "分类"
                Return CheckStrInList(oListLw, oXsItem.Xs.flno.value)
            Case "GHS", "供货商"
                Return CheckStrInList(oListLw, oXsItem.Xs.mrcs.value)
            Case "GZ", "柜组"
                Return CheckStrInList(oListLw, oXsItem.Xs.gz.value)
            Case "USER", "自定义组"
                ' Here the whole list string is used as a single group id, not split on commas.
                Return CheckInUserGroup(sListString, oXsItem.Xs.spno.value)
            Case "支付方式" '这个主要用于  付款后一定要满足的情况
                Return True '支付时判断
            Case "ALL", "全场"
                Return True

        End Select
        Return False
    End Function
    Private Function CheckInUserGroup(ByVal sGroupId As String, ByVal sSpno As String)
        ' A match needs a group row with that parentid and this product number.
        Dim oXs() As Data.DataRow = dCxSpGroup.Select("parentid='" & sGroupId & "' and spno='" & sSpno & "'")
        If oXs.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function CheckNO1InString(ByVal sStr As String, ByVal sNo1 As String) As Boolean
        Return CheckStrInList(sStr, sNo1, 4)


    End Function
    ''' <summary>
    ''' Each item writes itself with its position in _items as the running index, starting at 0.
    ''' </summary>
    Sub SaveToFile(ByVal sFile As String, ByVal sMode As String)
        Dim i As Integer = 0
        For Each oItem As GlobalSaleItem In _items
            oItem.SaveToFile(sFile, sMode, i)
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds one promotion from INI data. The header comes from sSection, properties from
    ''' sSection_Property, detail rows from the sKey_CstA1 section, and sale-line positions from the
    ''' sKey_XsPoint section.
    ''' </summary>
    Sub LoadFromFile(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal oXsItems As List(Of XsItemInfo))

        Dim buf As String = ""
        Dim oGlobalItem As GlobalSaleItem = Nothing
        Dim oH As csta0Info = Nothing
        Dim ocsta1 As csta1Info = Nothing
        Dim nTag As Integer = 0
        Dim sNumkey As String = ""

        ' An empty or missing header value means nothing is loaded for this key.
        buf = GetS.RIni(sFile, sSection, sKey, "")
        If buf <> "" Then
            oGlobalItem = New GlobalSaleItem
            oH = New csta0Info
            SetValueFromString(buf, oH)
            oGlobalItem.CstA0 = oH
            oGlobalItem.SetSpTab(Acc)

            oGlobalItem.Parent = Me

            buf = GetS.RIni(sFile, sSection & "_Property", sKey, "")

            SetPropertyValueFromString(buf, oGlobalItem)

            '   开始读ocsta1
            nTag = Ini.NumKeys(sFile, sKey & "_CstA1")
            For n As Integer = 0 To nTag - 1
                sNumkey = Ini.GetKey(sFile, sKey & "_CstA1", n)
                buf = GetS.RIni(sFile, sKey & "_CstA1", sNumkey, "")
                If buf <> "" Then
                    ocsta1 = New csta1Info
                    SetValueFromString(buf, ocsta1)
                    oGlobalItem.CstA1.Add(ocsta1)
                End If

            Next
            nTag = Ini.NumKeys(sFile, sKey & "_XsPoint")
            For n As Integer = 0 To nTag - 1
                sNumkey = Ini.GetKey(sFile, sKey & "_XsPoint", n)
                ' Missing values default to -1 and are skipped. Any other number is used as a
                ' position in oXsItems, and an out-of-range position is logged and shown, not
                ' thrown.
                buf = GetS.RIni(sFile, sKey & "_XsPoint", sNumkey, "-1")
                If Val(buf) >= 0 Then
                    If oXsItems.Count > 0 Then
                        Try
                            oGlobalItem.oXsList.Add(oXsItems(Val(buf)))
                        Catch ex As Exception
                            XsSetInfo.WriteError(ex, "")
                            MsgBox(ex.Message)
                        End Try

                    End If
                End If

            Next
            ' Loaded items are added straight to _items without raising E_AddGlobalItem.
            _items.Add(oGlobalItem)

        End If

    End Sub

    Public Property Items() As List(Of GlobalSaleItem)
        Get
            Return _items
        End Get
        Set(ByVal value As List(Of GlobalSaleItem))
            _items = value
        End Set
    End Property
    Public Property JzGroup() As List(Of GlobalGroup)
        Get
            Return _JzGroup
        End Get
        Set(ByVal value As List(Of GlobalGroup))
            _JzGroup = value
        End Set
    End Property
    Property ZsItem() As List(Of XsItemInfo)
        Get
            Return _ZsItem
        End Get
        Set(ByVal value As List(Of XsItemInfo))
            _ZsItem = value
        End Set
    End Property
    ''' <summary>
    ''' Replaces the custom product-group table used by CheckInUserGroup and returns True on
    ''' success.
    ''' </summary>
    Public Function SetCxSpGroupDataTableV2(ByVal dCxSpTab1 As DataTable) As Boolean

        Try
            dCxSpGroup = Nothing
            dCxSpGroup = dCxSpTab1

            Return True
        Catch ex As Exception
            XsSetInfo.WriteError(ex, "")
            Return False
        End Try

    End Function
End Class
