Option Explicit On
Imports XsInterFaces
Imports XsParaClass
Imports MicrocodeShared.MicrocodeStrIoClass
#Region "销售运行状态Object"

''' <summary>
''' One sale line's state, whose fields CopyToMe overwrites in place and which the save and load
''' methods below turn into a property string and back.
''' </summary>
<Serializable()>
Public Class M_SaleStateItem
    Inherits StateItemBase

    ''' <summary>
    ''' StateChanging is raised before CopyToMe assigns anything and StateChanged after, so a
    ''' handler can read the old values first and the new ones second.
    ''' </summary>
    Public Event StateChanging(ByVal MState As M_SaleStateItem)
    Public Event StateChanged(ByVal MState As M_SaleStateItem)
    Public Property cstTime_Id As String = ""
    Public Sub New(ByVal sId As XsItemState)
        MyBase.New(sId)
    End Sub

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Overwrites this item's values with those of newZt while keeping this instance, so
    ''' anything holding a reference to it sees the new data; Id, Indexid and CxState are not
    ''' assigned here.
    ''' </summary>
    Public Sub CopyToMe(ByVal newZt As M_SaleStateItem)
        RaiseEvent StateChanging(Me)
        other2 = newZt.other2
        ZKL = newZt.ZKL
        oldLsj = newZt.oldLsj
        newLsj = newZt.newLsj
        oldJe = newZt.oldJe
        newJe = newZt.newJe
        oldSl = newZt.oldSl
        newSl = newZt.newSl
        UseSl = newZt.UseSl
        CxMode = newZt.CxMode
        CxLx = newZt.CxLx
        CxJustShow = newZt.CxJustShow
        CxjustShowText = newZt.CxjustShowText
        XpointSl = newZt.XpointSl
        XpointIndex = newZt.XpointIndex
        Ms = newZt.Ms
        Value = newZt.Value
        AddMoney = newZt.AddMoney
        ' VipItem is cloned so the two items do not share one object; when newZt has no
        ' VipItem, this item keeps the one it already had.
        If Not newZt.VipItem Is Nothing Then
            VipItem = newZt.VipItem.clone
        End If
        RaiseEvent StateChanged(Me)
    End Sub
#Region "状态的保存"
    '保存到物理文件中, nIndex是 序列号， sIdKey 是主键的Value，项目可能不一样
    Public Sub SaveToFile(ByVal sFile As String, ByVal sSection As String, ByVal sIdKey As String, ByVal nIndex As Integer, ByVal XsCxstateIndex As Integer)
        Dim sTmp As String
        ' The property string is built with the XsCxState type passed in; CxState itself is
        ' stored separately below as an index into a list.
        sTmp = IxdeTroTools.GetObjPropertyString(Me, New Type() {GetType(XsCxState)})
        ' Line feeds, carriage returns and tabs are removed so the whole value stays on a
        ' single INI line.
        sTmp = Replace(sTmp, vbLf, "")
        sTmp = Replace(sTmp, vbCr, "")
        sTmp = Replace(sTmp, vbTab, "")
        GetS.WIni(sFile, sSection, sIdKey, sTmp)
        ' The companion section holds the index when CxState is set and -1 otherwise; LoadFromFile
        ' reads -1 or a missing key as no CxState and leaves CxState untouched.
        If Not CxState Is Nothing Then
            GetS.WIni(sFile, sSection & "_XsCxState", sIdKey, XsCxstateIndex.ToString)
        Else
            GetS.WIni(sFile, sSection & "_XsCxState", sIdKey, "-1")
        End If

    End Sub
    Public Sub SaveToFileAll(ByVal sFile As String, ByVal nIndex As Integer)
        Dim sTmp As String
        sTmp = IxdeTroTools.GetObjPropertyString(Me, New Type() {GetType(XsCxState)})
        sTmp = Replace(sTmp, vbLf, "")
        sTmp = Replace(sTmp, vbCr, "")
        sTmp = Replace(sTmp, vbTab, "")
        ' Each item gets its own key in the shared XsStateItems section, for example XsState0
        ' for nIndex 0 and XsState3 for nIndex 3.
        GetS.WIni(sFile, "XsStateItems", "XsState" & nIndex.ToString, sTmp)
    End Sub
    ''' <summary>
    ''' Nothing is written when dRunTable is Nothing; otherwise one row is added whose runsql
    ''' column holds an insert statement built from this item's values.
    ''' </summary>
    Public Sub SaveToMdbAll(ByVal dRunTable As DataTable)
        Dim sTmp As String
        sTmp = IxdeTroTools.GetObjPropertyString(Me, New Type() {GetType(XsCxState)})
        If Not dRunTable Is Nothing Then
            Dim nRow As DataRow = dRunTable.NewRow
            Dim XsstateTableInfo As New seaPosTableInfo.xsstateInfo
            ' Copies the property string into the matching fields of the table-info object
            ' before it builds the insert text.
            SetValueFromString(sTmp, XsstateTableInfo)
            nRow.Item("runsql") = XsstateTableInfo.InsertString("onlyid", "", False, False)
            XsstateTableInfo = Nothing
            dRunTable.Rows.Add(nRow)
            ' AcceptChanges marks the new row as unchanged, so the table carries the SQL text
            ' as data rather than as a pending row change.
            dRunTable.AcceptChanges()
        End If
    End Sub
    '修改类为一个个的参数
    Private Sub SetValueFromString(ByVal sString As String, ByVal oItem As Object)
        Dim aKeys As String() = sString.Split(New [Char]() {","c})
        Dim sName As String = ""
        Dim sValue As String = ""
        For Each pair As String In aKeys
            If Not pair Is Nothing Then
                IxdeTroTools.GetPv(pair, sName, sValue, "=")
                SetItemValue(oItem, sName, sValue)
            End If
        Next
    End Sub
    Private Sub SetItemValue(ByVal obj As Object, ByVal sName As String, ByVal sValue As Object)
        Dim property_ As System.Reflection.PropertyInfo
        ' The lookup ignores case, and names that match no public instance property are
        ' skipped without an error.
        property_ = obj.[GetType]().GetProperty(sName, System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase)
        If property_ Is Nothing Then
            Exit Sub
        End If
        Dim pv As seaPosTableInfo.InfoBase
        ' The property holds an InfoBase object, and it is that object's value that is set,
        ' not the property itself.
        pv = (property_.GetValue(obj, Nothing))
        pv.value = sValue
    End Sub
    Public Sub LoadFromFile(ByVal sFile As String, ByVal sSection As String, ByVal sIdKey As String, ByVal oCx As List(Of XsCxState))
        Dim sTmp As String = ""
        Dim sCisu As String = "-1"
        sTmp = GetS.RIni(sFile, sSection, sIdKey, "")
        ' A missing or blank key leaves the item exactly as it was.
        If sTmp.Trim <> "" Then
            sCisu = GetS.RIni(sFile, sSection & "_XsCxState", sIdKey, "-1")
            ' Properties are restored first; CxState is then taken from oCx by the stored
            ' index, for example index 2 gives oCx(2).
            IxdeTroTools.SetPropertyValueFromString(sTmp, Me)
            If Val(sCisu) >= 0 Then
                If Not oCx Is Nothing Then
                    CxState = oCx(CInt(Val(sCisu)))
                End If
            End If
        End If
    End Sub

#End Region
End Class
Public Class A_SaleStateItem
    Inherits StateItemBase
    Public Sub New(ByVal sId As String)
        ' CInt throws if sId is not numeric text.
        MyBase.New(CInt(sId))
    End Sub
End Class
#End Region
#Region "销售Class"
<Serializable()>
Public Class SaleStateBase
    Private _XsItemState As XsItemState = XsItemState.Xs
    Public Property XsState As Object
        Set(ByVal value As Object)
            ' The setter converts with CInt, so any value passed in must be numeric; the
            ' getter returns the stored enum value boxed as Object.
            _XsItemState = CInt(value)
        End Set
        Get
            Return _XsItemState
        End Get
    End Property
End Class
<Serializable()>
Public Class SaleStateClass
    Inherits SaleStateBase
    ''' <summary>
    ''' The main sale lines, kept in the order they were added; Set_MState stores each item's
    ''' position in Indexid.
    ''' </summary>
    Private _M_State As IList(Of M_SaleStateItem) = New List(Of M_SaleStateItem)
    Private _A_State As IList(Of A_SaleStateItem) = New List(Of A_SaleStateItem)
    Public Event MStateAdded(ByVal oMState As M_SaleStateItem, ByVal sMode As String, ByVal sHfMode As String, ByVal sShowYhInfo As String)
    Public Event MStateDeleted(ByVal oMState As M_SaleStateItem, ByVal sMode As String)
    Public Event MStateDeletedALL(ByVal oSaveState() As XsItemState, ByVal isNotList As Boolean)
    Public Event MStateChanged(ByVal oMState As M_SaleStateItem, ByVal sMode As String)
    Public Event MStateChangedAll(ByVal sMode As String)
    Public Property cstTime_Id As String = ""
    '主交易
    <Xml.Serialization.XmlElement("M_State", GetType(M_SaleStateItem))>
    Public Property M_State() As IList(Of M_SaleStateItem)
        Get
            Return _M_State
        End Get
        Set(ByVal value As IList(Of M_SaleStateItem))
            _M_State = value
        End Set
    End Property
    '重叠操作
    <Xml.Serialization.XmlIgnore()>
    Public Property A_State() As IList(Of A_SaleStateItem)
        Get
            Return _A_State
        End Get
        Set(ByVal value As IList(Of A_SaleStateItem))
            _A_State = value
        End Set
    End Property
    '增加销售
    Public Function Set_MState(ByVal oItem As M_SaleStateItem, sMode As String, sShowYhInfo As String) As String
        Dim mflag As Boolean = False
        If oItem.IfOnly Then
            For Each M_Cx As M_SaleStateItem In M_State
                If UCase(M_Cx.Id) = UCase(oItem.Id) Then
                    mflag = True
                    M_Cx.CopyToMe(oItem)
                    Return "CHG"
                End If
            Next
        End If
        ' Indexid equals the list position at insertion, so the first item gets 0 and the
        ' third gets 2.
        oItem.Indexid = _M_State.Count '重叠性的实质.
        _M_State.Add(oItem)
        RaiseEvent MStateAdded(oItem, sMode, "SALE", sShowYhInfo)
        Return "ADD"
    End Function
    '取得售价中的最低售价
    Public Function GetMstateMinLsj() As Decimal
        Dim minLsj As Decimal
        ' The large starting value marks "nothing found yet"; lines with newLsj 5, 0 and 3
        ' give 3, and if every newLsj is 0 the result is 0.
        minLsj = 9999999999D
        For Each M_Cx As M_SaleStateItem In M_State
            If M_Cx.newLsj <> 0 Then
                If M_Cx.newLsj <= minLsj Then minLsj = M_Cx.newLsj
            End If
        Next
        If minLsj = 9999999999D Then
            minLsj = 0
        End If
        Return minLsj
    End Function

    ''' <summary>
    ''' Returns the newLsj of the last line whose value is not zero; for 5, 3, 0 in list order
    ''' the result is 3, and for an empty list it is 0.
    ''' </summary>
    Public Function GetMstateLastLsj() As Decimal
        Dim reLsj As Decimal = 0
        For Each M_Cx As M_SaleStateItem In M_State
            If M_Cx.newLsj <> 0 Then
                reLsj = M_Cx.newLsj
            End If
        Next
        Return reLsj
    End Function

    ''' <summary>
    ''' Only for an IfOnly item does this add up Value over the lines whose Equals accepts it;
    ''' for any other item it returns 0.
    ''' </summary>
    Public Function GetStateValue(ByVal _MState As M_SaleStateItem) As Decimal
        If _MState.IfOnly Then
            Dim orec As Decimal = 0
            For Each oCx As M_SaleStateItem In M_State
                If oCx.Equals(_MState) Then orec += oCx.Value
            Next
            Return orec
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Only raises the event; the list itself is not changed.
    ''' </summary>
    Public Sub DeleteAllMState(ByVal oSaveState() As XsItemState, ByVal isNotList As Boolean)
        RaiseEvent MStateDeletedALL(oSaveState, isNotList)
    End Sub
    Public Sub ClearMState(ByVal oSaveState() As XsItemState, ByVal isNotList As Boolean)
        Dim bInList As Boolean = True
        Dim bNotInList As Boolean = True
        Dim i As Integer = 0
        '销售项目清掉是要同时清掉收银，这样收银的状态也全部清掉了但是重复的东西属于辅助功能，它可以比主销售优先清掉，后面的ui相当于主销售的ui，除非主销售可以运行了，否则
        '所有东西是可重复清的也就是说主销售的清除过程要可以不停的点击保证所有状态都可以清掉，清掉就是状态清掉，不需要操作数据库。
        '先把重叠的都清掉，而主销售的状态也要同时清掉
        RaiseEvent MStateDeletedALL(oSaveState, isNotList)
        ' When oSaveState is Nothing or the list is already empty, every item is cleared.
        If oSaveState IsNot Nothing And _M_State.Count > 0 Then
            While i <= _M_State.Count - 1
                ' With isNotList False, oSaveState lists the Ids to keep; with True, it lists
                ' the Ids to remove. For Ids A, B, C and oSaveState {B}, False leaves B and
                ' True leaves A and C.
                bNotInList = Not isNotList
                For Each oIdv As XsItemState In oSaveState
                    If oIdv = _M_State(i).Id Then
                        bNotInList = isNotList
                        Exit For
                    End If
                Next
                If bNotInList = True Then
                    _M_State.RemoveAt(i)
                    ' After each removal the scan starts again from index 0, so the loop ends
                    ' only when a full pass removes nothing.
                    i = 0
                Else
                    i += 1
                End If
            End While
        Else
            _M_State.Clear()
        End If
    End Sub
    '此处不涉及到系统的生被动更改，所以肯定是主状态的改变，就是销售或收银的改变
    Public Sub StateChanged(ByVal oMState As M_SaleStateItem, ByVal sMode As String)
        RaiseEvent MStateChanged(oMState, sMode)
    End Sub

    ''' <summary>
    ''' Only raises MStateChangedAll; the list is not touched.
    ''' </summary>
    Public Sub StateChangedAll(ByVal sMode As String)
        RaiseEvent MStateChangedAll(sMode)
    End Sub
    '删除销售
    Public Sub DeleteMState(ByVal oMState As M_SaleStateItem, ByVal sMode As String)
        ' The first line that Equals accepts is removed and the event is raised afterward;
        ' Exit For stops the loop at once because the list has just changed.
        For Each oXsState As M_SaleStateItem In M_State
            If oXsState.Equals(oMState) Then
                _M_State.Remove(oMState)
                RaiseEvent MStateDeleted(oMState, sMode)
                Exit For
            End If
        Next
    End Sub
    '删除销售
    Public Sub DeleteMState(ByVal sId As XsItemState, ByVal sMode As String)
        ' Only the first line with this Id is deleted, and the loop exits right away because
        ' the delegated call changes the list.
        For Each oXsState As M_SaleStateItem In M_State
            If oXsState.Id = sId Then
                DeleteMState(oXsState, sMode)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the first line with the given Id, or Nothing when no line has it.
    ''' </summary>
    Public Function GetMStateById(ByVal sId As XsItemState) As M_SaleStateItem
        For Each oXsState As M_SaleStateItem In M_State
            If oXsState.Id = sId Then
                Return oXsState
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' 取得状态头a,m,z,n_, 表示重叠，主交易，重叠+主交易，都没有
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetZtBz() As String
        ' The result is "__" when both lists are empty, "M_" for main lines only, "A_" for
        ' A_State items only, and "Z_" for both; for example, 2 main lines and no A_State
        ' items give "M_".
        Dim sbz As String = "__" '状态头有重叠交易，主交易，
        If _M_State.Count > 0 And _A_State.Count <= 0 Then
            sbz = "M_"
        End If
        If _M_State.Count <= 0 And _A_State.Count > 0 Then
            sbz = "A_"
        End If
        If _M_State.Count > 0 And _A_State.Count > 0 Then
            sbz = "Z_"
        End If
        Return sbz
    End Function
    Public Sub New()
    End Sub
End Class
#End Region
Public Class LshSeekClass
    Public ctime As String = ""
    Public Lsh As String = ""
    ''' <summary>
    ''' Both lists start empty rather than Nothing, so callers can add to them right away.
    ''' </summary>
    Public XsItems As New List(Of XsShow)
    Public XsFkshow As New List(Of String)
End Class
