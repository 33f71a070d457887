Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Imports seaPosTableInfo
Imports CxCritical
Imports MicrocodeShared
<Serializable()>
Partial Public Class XsItemInfo
    Inherits XsItemBase
    Private _Sc0 As New sc0Info()
    Private _Xs As New xsInfo()
    ''' <summary>
    ''' _State holds the M_SaleStateItem list that SaveToFile writes, LoadFromFile appends to and
    ''' the GetXpoint lookups scan. Callers reach it through State.
    ''' </summary>
    Private _State As New SaleStateClass
    Private _OldXsData As New OldXsData
    Private _LyClass As New LyClass
    ''' <summary>
    ''' The order of _CxList matters. SaveToFile stores each state's link to its XsCxState as a
    ''' position in this list, and LoadFromFile relinks states by that same position, so the list
    ''' must be rebuilt in saved order before the states are loaded.
    ''' </summary>
    Private _CxList As New List(Of XsCxState)
    Private _IsCanGlobalSale As Boolean = False
    Public Property cstTime_Id As String = ""
    ''' <summary>
    ''' D_GetValues is an optional callback. GetValues returns Nothing when it is unset instead of
    ''' failing.
    ''' </summary>
    Public D_GetValues As DD_GetValues = Nothing

    Public Event StateEndAdded(sMode As String)
    Public Event StateBeginAdded(sMode As String)
    Public Event EStateReShow(oState As M_SaleStateItem, sMode As String)
    Public Event ChangeToOtherSp(oXsItem As XsItemInfo, changValueList As List(Of String))
    Public _isZs As Boolean

    Private _Voubuy_P_id As String = ""
    Private _Voubuy_Vou_id As String = ""
    Public Property Voubuy_P_id As String
        Get
            ' The getter turns a Nothing backing value into an empty string, so callers can
            ' concatenate or compare without a null check. The setter still stores Nothing as
            ' given.
            If _Voubuy_P_id Is Nothing Then
                Return ""
            End If
            Return _Voubuy_P_id
        End Get
        Set(value As String)
            _Voubuy_P_id = value
        End Set
    End Property
    Public Property Voubuy_Vou_id As String
        Get
            If _Voubuy_Vou_id Is Nothing Then
                Return ""
            End If
            Return _Voubuy_Vou_id
        End Get
        Set(value As String)
            _Voubuy_Vou_id = value
        End Set
    End Property
    Private _isCanCx As Boolean = False
    Public Property isCanCx As Boolean
        Get
            Return _isCanCx
        End Get
        Set(value As Boolean)
            _isCanCx = value
        End Set
    End Property

    Public Property IsCanGlobalSale As Boolean
        Get
            Return _IsCanGlobalSale
        End Get
        Set(value As Boolean)
            _IsCanGlobalSale = value
        End Set
    End Property
    Public Property NowLyclass As LyClass
        Get
            Return _LyClass
        End Get
        Set(value As LyClass)
            _LyClass = value
        End Set
    End Property
    Public Function GetValues(ByVal sBz As String) As Object
        If D_GetValues Is Nothing Then Return Nothing
        Return D_GetValues(sBz)
    End Function
    Sub FireChangeSp(changeValueList As List(Of String))
        RaiseEvent ChangeToOtherSp(Me, changeValueList)
    End Sub
    Public Function getPrintXsdj() As String

        ' With a zero xssl, the stored xsdj is returned as it is, so the division below never
        ' divides by zero.
        If Xs.xssl.value = 0 Then Return Xs.xsdj.value.ToString()

        ' Only a positive xsje can replace xsdj. A zero or negative xsje always prints xsdj.
        If (Xs.xsje.value > 0) Then

            ' If xsdj times xssl falls short of xsje, the printed price is xsje divided by xssl,
            ' rounded to two places. For example, xsdj 3, xssl 3 and xsje 10 give 9 < 10, so
            ' "3.33" is returned.
            If (Xs.xsdj.value * Xs.xssl.value < Xs.xsje.value) Then
                Return CDec(Math.Round(Xs.xsje.value / Xs.xssl.value, 2)).ToString
            Else
                Return Xs.xsdj.value.ToString()
            End If
        Else
            Return Xs.xsdj.value.ToString()
        End If
    End Function
    ''' <summary>
    ''' Writes the line under key "Xs" plus Index in section Xsitems. Then it writes the old values,
    ''' the LyClass, each state into section key_State and each XsCxState into key_CxList, numbering
    ''' entries from zero in list order.
    ''' </summary>
    Public Sub SaveToFile(ByVal sFile As String)
        _Xs.SetDateTime()
        Dim sText As String = ""
        ' The key depends on Index, so LoadParentFromFile must be called with the same Index to
        ' rebuild the matching partner section names.
        Dim mSection As String = "Xs" & Index.ToString
        Dim nIndex As Integer = 0
        Dim stateIndex As Integer = -1
        sText = GetSaveString(Xs, "*")
        MicrocodeStrIoClass.GetS.WIni(sFile, "Xsitems", mSection, sText)
        _OldXsData.SaveToFile(sFile, mSection)
        If _LyClass IsNot Nothing Then _LyClass.SaveToFile(sFile, mSection)
        For Each oStateItem As M_SaleStateItem In _State.M_State
            ' stateIndex stays -1 when a state has no XsCxState. IndexOf also yields -1 when the
            ' XsCxState is not in CxList, so both cases load back without a link.
            stateIndex = -1
            If oStateItem.CxState IsNot Nothing Then stateIndex = CxList.IndexOf(oStateItem.CxState)
            oStateItem.SaveToFile(sFile, mSection + "_State", "State" + nIndex.ToString, nIndex, stateIndex)
            nIndex += 1
        Next
        nIndex = 0
        For Each oCxState As XsCxState In _CxList
            oCxState.SaveToFile(sFile, mSection + "_CxList", "XsCxState" + nIndex.ToString(), nIndex)
            nIndex += 1
        Next

    End Sub

    ''' <summary>
    ''' Does not reach a database itself. It builds an insert statement from _Xs and appends it as a
    ''' new row in the runSql column of dRunTable, and does nothing when the table is Nothing.
    ''' </summary>
    Public Sub SaveToMdb(ByVal dRunTable As DataTable)
        _Xs.SetDateTime()
        If dRunTable IsNot Nothing Then
            Dim sSql = _Xs.InsertString("onlyid", "", False, False)
            Dim row As DataRow = dRunTable.NewRow
            row("runSql") = sSql
            dRunTable.Rows.Add(row)
            ' AcceptChanges marks the new row as Unchanged, so code that picks rows by RowState
            ' will not see it as Added.
            dRunTable.AcceptChanges()
        End If

    End Sub
    ''' <summary>
    ''' Mirrors SaveToFile. It reads the line, then Sc0, the old values and the LyClass, then the
    ''' XsCxState list, and last the states, which need the rebuilt list to relink by index.
    ''' Partners are restored separately by LoadParentFromFile once every line exists.
    ''' </summary>
    Public Sub LoadFromFile(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal oXsset As XsSetInfo)
        Dim sText As String = ""
        Dim oCxState As XsCxState = Nothing
        Dim oState As M_SaleStateItem = Nothing
        sText = MicrocodeStrIoClass.GetS.RIni(sFile, sSection, sKey, "")
        SetValueFromString(sText, Xs)
        ' Sc0 is looked up by the just-loaded Xs.spno, so Xs must be filled first. The default
        ' here is a single space rather than an empty string.
        sText = MicrocodeStrIoClass.GetS.RIni(sFile, "Sc0Infos", Xs.spno.value, " ")
        SetValueFromString(sText, Sc0)
        _OldXsData.LoadFromFile(sFile, sKey)
        _LyClass.LoadFromFile(sFile, sKey)
        ' A loaded spno of "NOTHING" drops the LyClass entirely. Later code then sees _LyClass as
        ' Nothing, and SaveToFile skips writing it.
        If _LyClass.spno = "NOTHING" Then _LyClass = Nothing
        '重叠状态
        Dim I As Integer = 0
        Dim sVal As String = CStr(0)
        Dim num As Integer = MicrocodeStrIoClass.Ini.NumKeys(sFile, sKey & "_CxList")
        Dim sConfs = ""
        ' CxList is cleared, but State.M_State is not, so loading twice into the same object
        ' appends the states a second time.
        CxList.Clear()
        For I = 0 To num - 1
            sVal = MicrocodeStrIoClass.Ini.GetKey(sFile, sKey & "_CxList", I)
            '叠加
            If CheckStrIn(sVal, "Critical") = False Then
                sConfs = MicrocodeStrIoClass.GetS.RIni(sFile, sKey & "_CxList", sVal & "_Critical", "-1")
                oCxState = New XsCxState()
                oCxState.XsSet = oXsset
                ' The stored index is -1 when the XsCxState had no Critical or its Critical was
                ' not in the set, and then Critical stays Nothing. A non-negative value picks that
                ' position in oXsset.Critical.Items.
                If Val(sConfs) >= 0 Then
                    oCxState.Critical = oXsset.Critical.Items(Val(sConfs))
                End If
                oCxState.LoadFromFile(sFile, sKey & "_CxList", sVal)
                CxList.Add(oCxState)
            End If
        Next
        '气泡提示
        num = MicrocodeStrIoClass.Ini.NumKeys(sFile, sKey & "_State")
        ' nIndex gives each loaded state its position in the section as Indexid.
        Dim nIndex As Integer = 0
        For I = 0 To num - 1
            sVal = MicrocodeStrIoClass.Ini.GetKey(sFile, sKey & "_State", I)
            oState = New M_SaleStateItem()
            oState.Indexid = nIndex
            oState.LoadFromFile(sFile, sKey & "_State", sVal, _CxList)
            ' cstTime_Id ends up as that of the last state loaded. With no states it keeps its
            ' previous value.
            cstTime_Id = oState.cstTime_Id
            State.M_State.Add(oState)
            nIndex += 1
        Next


    End Sub
    ''' <summary>
    ''' Must run after every line of the sale is loaded, because XsCxState.LoadParentFromFile
    ''' resolves partners through XsSet.XsItems. Section names are rebuilt exactly as SaveToFile
    ''' wrote them, for example "Xs0_CxList_XsCxState0_partner".
    ''' </summary>
    Public Sub LoadParentFromFile(ByVal sFile As String)
        Dim I As Integer = 0
        Dim sSection As String = ""
        For Each oXscx As XsCxState In _CxList
            sSection = "Xs" & Index.ToString() & "_CxList_XsCxState" & I.ToString() & "_partner"
            oXscx.LoadParentFromFile(sFile, sSection)
            I += 1
        Next
    End Sub

    <XmlElement("CxList", GetType(XsCxState))>
    Public Property CxList As List(Of XsCxState)
        Get
            Return _CxList
        End Get
        Set(value As List(Of XsCxState))
            _CxList = value
        End Set
    End Property
    Public ReadOnly Property NowOldXsData As Object
        Get
            Return _OldXsData
        End Get
    End Property
    ''' <summary>
    ''' Snapshots xsdj, xssl, xsje and zkje. SetOldTowNow copies the same four back, so the pair
    ''' lets a caller undo edits to them. VipId, ywItemId and Tcid are untouched by both.
    ''' </summary>
    Public Sub SetOldXsData()
        _OldXsData.Xsdj = _Xs.xsdj.value
        _OldXsData.Xssl = _Xs.xssl.value
        _OldXsData.Xsje = _Xs.xsje.value
        _OldXsData.Zkje = _Xs.zkje.value
    End Sub
    Public Sub SetOldTowNow()
        _Xs.xsdj.value = _OldXsData.Xsdj
        _Xs.xssl.value = _OldXsData.Xssl
        _Xs.xsje.value = _OldXsData.Xsje
        _Xs.zkje.value = _OldXsData.Zkje
    End Sub
    Public Property Sc0 As sc0Info
        Get
            Return _Sc0
        End Get
        Set(value As sc0Info)
            _Sc0 = value
        End Set
    End Property
    Public Property Xs As xsInfo
        Get
            Return _Xs
        End Get
        Set(value As xsInfo)
            _Xs = value
        End Set
    End Property
    Public ReadOnly Property State As SaleStateClass
        Get
            ' Every read of State copies the current cstTime_Id into the state class, so a change
            ' to cstTime_Id reaches it on the next access.
            If _State IsNot Nothing Then _State.cstTime_Id = cstTime_Id
            Return _State
        End Get
    End Property
    ''' <summary>
    ''' Returns the first state whose CxMode equals sId ignoring case and whose XpointSl and
    ''' XpointIndex both match, or Nothing. The three lookups below drop these conditions step by
    ''' step.
    ''' </summary>
    Public Function GetXpointIfExists(ByVal sId As String, ByVal nXpointSl As Decimal, ByVal nXpointIndex As Integer) As M_SaleStateItem
        For Each oState As M_SaleStateItem In _State.M_State
            If UCase(oState.CxMode) = UCase(sId) Then If oState.XpointSl = nXpointSl And oState.XpointIndex = nXpointIndex Then Return oState
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' True if any state has this mode, whatever its counts.
    ''' </summary>
    Public Function GetXpointotherIfExists(ByVal sId As String) As Boolean
        For Each oState As M_SaleStateItem In _State.M_State
            If UCase(oState.CxMode) = UCase(sId) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Matches the mode and XpointSl only, ignoring XpointIndex.
    ''' </summary>
    Public Function GetXpointAllIfExists(ByVal sId As String, ByVal nXpointSl As Decimal) As M_SaleStateItem
        For Each oState As M_SaleStateItem In _State.M_State
            If UCase(oState.CxMode) = UCase(sId) Then If oState.XpointSl = nXpointSl Then Return oState
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first state with the mode, ignoring both counts.
    ''' </summary>
    Public Function GetXpointDownJeIfExists(ByVal sId As String) As M_SaleStateItem
        For Each oState As M_SaleStateItem In _State.M_State
            If UCase(oState.CxMode) = UCase(sId) Then Return oState
        Next

        Return Nothing
    End Function

    Public Sub StateEndeddEvent(ByVal sMode As String)
        RaiseEvent StateEndAdded(sMode)
    End Sub
    Public Sub StateBeginAddEvent(ByVal sMode As String)
        RaiseEvent StateBeginAdded(sMode)
    End Sub
    Public Sub StateReShowEvent(ByVal oState As M_SaleStateItem, ByVal sMode As String)
        RaiseEvent EStateReShow(oState, sMode)
    End Sub
    ''' <summary>
    ''' Adds UseSl for this spno to the XsSet count and, unless dJumpCx is set, to the Critical
    ''' count before listing the state. RemoveCxState decides by the object's own dJumpCx property,
    ''' not by this argument.
    ''' </summary>
    Public Sub AddCxState(ByVal oCxState As XsCxState, Optional ByVal dJumpCx As Boolean = False)
        oCxState.XsSet.SetCxUseSl(Xs.spno.value, oCxState.UseSl)
        If dJumpCx = False Then
            oCxState.Critical.MakeCxOk(Xs.spno.value, oCxState.UseSl)
        End If
        CxList.Add(oCxState)
    End Sub

    Public Sub RemoveCxState(ByVal oCxState As XsCxState)
        ' Reverses AddCxState by passing the negated UseSl to the same counters.
        oCxState.XsSet.SetCxUseSl(Xs.spno.value, -oCxState.UseSl)
        If oCxState.dJumpCx = False Then
            oCxState.Critical.MakeCxOk(Xs.spno.value, -oCxState.UseSl)
        End If
        CxList.Remove(oCxState)
    End Sub
    ''' <summary>
    ''' Checks slots 1 to nCanUseSl for a "第N个降价" state whose XpointSl and XpointIndex both equal
    ''' the slot. It returns True at the first empty slot if any state of that mode exists. For
    ''' example, states at slots 1 and 3 with nCanUseSl 3 give True at slot 2. With no such state,
    ''' or nCanUseSl below 1, the result is False.
    ''' </summary>
    Public Function XpointCanDel(ByVal nCanUseSl As Decimal, ByVal nBsUse As Decimal) As Boolean
        Dim oXstate As M_SaleStateItem = Nothing
        ' Assigning the Decimal to an Integer rounds to the nearest even value, so 2.5 checks only
        ' two slots.
        Dim nIndex As Integer = nCanUseSl
        For I = 1 To nIndex
            oXstate = GetXpointIfExists("第N个降价", I, I)
            If oXstate Is Nothing Then
                If GetXpointotherIfExists("第N个降价") Then Return True
            End If

        Next
        Return False
    End Function

    Public Delegate Function DD_GetValues(ByVal sBz As String) As Object

End Class

<Serializable()>
Public Class OldXsData
    ''' <summary>
    ''' Line feeds, carriage returns and tabs are stripped so the value stays on one INI line. It is
    ''' stored in section oldXsData under the line's key.
    ''' </summary>
    Public Sub SaveToFile(ByVal sFile As String, ByVal sIdkey As String)
        Dim sText As String = ""
        sText = GetObjFiledsString(Me, Nothing)
        sText = Replace(sText, Chr(10), "")
        sText = Replace(sText, Chr(13), "")
        sText = Replace(sText, Chr(9), "")
        MicrocodeStrIoClass.GetS.WIni(sFile, "oldXsData", sIdkey, sText)
    End Sub
    Public Sub LoadFromFile(ByVal sFile As String, ByVal sIdKey As String)
        Dim sText As String = ""
        sText = MicrocodeStrIoClass.GetS.RIni(sFile, "oldXsData", sIdKey, "")
        SetFieldValueFromString(sText, Me)
    End Sub
    Public Xssl As Decimal = 0
    Public Xsdj As Decimal = 0
    Public Xsje As Decimal = 0
    Public Zkje As Decimal = 0
    Public VipId As String = ""
    Public ywItemId As String = ""
    Public Tcid As String = ""
End Class
<Serializable()>
Public Class XsCxState
    Private _Critical As Critical = Nothing
    Private _XsSet As XsSetInfo = Nothing
    Private _sGuid As String = ""
    Private _m_State As M_SaleStateItem
    ''' <summary>
    ''' Writes the properties as one line, then the Critical index under sIdKey plus "_Critical".
    ''' Each partner is written in its own section as its Index, numbered parent_0 upward.
    ''' </summary>
    Public Sub SaveToFile(ByVal sFile As String, ByVal sSection As String, ByVal sIdKey As String, ByVal nMeIndex As Integer)
        Dim oType As Type() = {GetType(M_SaleStateItem), GetType(Critical), GetType(XsSetInfo), GetType(List(Of XsItemInfo))}
        Dim sText As String = ""
        Dim nCriticalIndex As Integer = -1
        Dim nParentIndex As Integer = 0
        sText = GetObjPropertyString(Me, oType)
        sText = Replace(sText, Chr(10), "")
        sText = Replace(sText, Chr(13), "")
        sText = Replace(sText, Chr(9), "")
        MicrocodeStrIoClass.GetS.WIni(sFile, sSection, sIdKey, sText)
        ' XsSet must be set whenever Critical is. The index is -1 when Critical is Nothing or not
        ' among XsSet.Critical.Items.
        If Critical IsNot Nothing Then nCriticalIndex = XsSet.Critical.Items.IndexOf(Critical)
        MicrocodeStrIoClass.GetS.WIni(sFile, sSection, sIdKey & "_Critical", nCriticalIndex.ToString())
        nParentIndex = 0
        '保存所属商品
        For Each oitem As XsItemInfo In partner
            ' The stored value is the item's Index, which LoadParentFromFile uses as a position in
            ' XsSet.XsItems, so the two must agree.
            MicrocodeStrIoClass.GetS.WIni(sFile, sSection & "_" & sIdKey & "_partner", "parent_" & nParentIndex.ToString(), oitem.Index.ToString())
            nParentIndex += 1
        Next

        oType = Nothing
    End Sub
    Public Sub LoadFromFile(ByVal sFile As String, ByVal sSection As String, ByVal sIdKey As String)
        Dim sText As String = ""
        sText = MicrocodeStrIoClass.GetS.RIni(sFile, sSection, sIdKey, "")
        SetPropertyValueFromString(sText, Me)
    End Sub
    ''' <summary>
    ''' Clears partner, then maps each stored index back to XsSet.XsItems. XsSet must already be
    ''' set, which LoadFromFile of XsItemInfo does.
    ''' </summary>
    Public Sub LoadParentFromFile(ByVal sFile As String, ByVal sSection As String)
        Dim sText As String = ""
        Dim nNum As Integer = 0
        Dim I As Integer = 0
        Dim sIdKey As String = ""
        Dim nItemIndex As Integer = -1
        Dim oParent As XsItemInfo = Nothing
        partner.Clear()

        nNum = MicrocodeStrIoClass.Ini.NumKeys(sFile, sSection)
        For I = 0 To nNum - 1
            sIdKey = MicrocodeStrIoClass.Ini.GetKey(sFile, sSection, I)
            sText = MicrocodeStrIoClass.GetS.RIni(sFile, sSection, sIdKey, "")
            ' Negative indexes and indexes at or past XsItems.Count are skipped silently. Val
            ' turns empty or non-numeric text into 0, which selects the first item.
            If Val(sText) >= 0 Then
                If Val(sText) < XsSet.XsItems.Count Then
                    oParent = XsSet.XsItems(Val(sText))
                    partner.Add(oParent)
                End If
            End If
        Next
    End Sub

    Public Property Guid As String
        Set(value As String)
            _sGuid = value
        End Set
        Get
            Return _sGuid
        End Get
    End Property
    Public Property M_State As M_SaleStateItem
        Get
            Return _m_State
        End Get
        Set(value As M_SaleStateItem)
            _m_State = value
        End Set
    End Property
    Public Property XsSet As XsSetInfo
        Get
            Return _XsSet
        End Get
        Set(value As XsSetInfo)
            _XsSet = value
        End Set
    End Property
    Public Property Critical As Critical
        Get
            Return _Critical
        End Get
        Set(value As Critical)
            _Critical = value
        End Set
    End Property
    Private _UseSl As Decimal = 0
    ''' <summary>
    ''' 占用叠加会员数量
    ''' </summary>
    ''' <returns></returns>
    Public Property UseSl As Decimal
        Set(value As Decimal)
            _UseSl = value
        End Set
        Get
            Return _UseSl
        End Get
    End Property
    Private _RepeatSl As Decimal = 0
    ''' <summary>
    '''叠加类型的商品数量
    ''' </summary>
    ''' <returns></returns>
    Public Property RepeatSl As Decimal
        Set(value As Decimal)
            _RepeatSl = value
        End Set
        Get
            Return _RepeatSl
        End Get
    End Property
    Private _Partner As List(Of XsItemInfo) = Nothing
    <XmlElement("partner", GetType(XsItemInfo))>
    Public Property partner As List(Of XsItemInfo)
        Set(value As List(Of XsItemInfo))
            _Partner = value
        End Set
        Get
            Return _Partner
        End Get
    End Property
    Private _XpointSl As Decimal = 0
    ''' <summary>
    ''' 叠加商品时归属第几个降价数据
    ''' </summary>
    ''' <returns></returns>
    Public Property XpointSl As Decimal
            Set(value As Decimal)
                _XpointSl = value
            End Set
            Get
                Return _XpointSl
            End Get
        End Property
    Sub New()
        ' Starting with an empty list lets SaveToFile and LoadParentFromFile loop over partner
        ' without a null check, though the setter can still assign Nothing.
        _Partner = New List(Of XsItemInfo)
    End Sub
    Private _dJumpCx As Boolean = False
    Public Property dJumpCx As Boolean
            Set(value As Boolean)

                _dJumpCx = value
            End Set
            Get
                Return _dJumpCx
            End Get
        End Property
End Class

''' <summary>
''' XmlSerializer shape: a SaveTop root with an Items array of SaveP elements carrying value and
''' name attributes. Only SaveP is declared for oItems, so adding any other type makes XmlSerializer
''' throw.
''' </summary>
<XmlRoot("SaveTop")>
Public Class SaveTop
    <XmlArray("Items")>
    <XmlArrayItem("SaveP", GetType(SaveP))>
    Public oItems As New ArrayList

    Public Sub [add](ByVal value As Object)
        oItems.Add(value)
    End Sub
End Class
<Serializable()>
Public Class SaveP
    <XmlAttribute("value")> Public value As String
    <XmlAttribute("name")> Public name As String
End Class
Public Class SerializeAnyFreakingObject(Of T)
    ''' <summary>
    ''' Serialize any object to string
    ''' </summary>
    ''' <param name="oObject">the object to be serialized</param>
    ''' <returns>Retruns the serialize object as a string</returns>
    Public Function SerializeFontObject(ByVal oObject As T) As String

        Dim oFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim oStream As New System.IO.MemoryStream()

        Try

            oFormatter.Serialize(oStream, oObject)

            Return System.Convert.ToBase64String(oStream.ToArray())

        Catch
            Return String.Empty
        Finally
            oStream.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deserialize a string to an object
    ''' </summary>
    ''' <param name="sString">the object to be deserialized</param>
    ''' <returns>Retruns the deserialize string as a object(T)</returns>
    Public Function DeserializeFontObject(ByVal sString As String) As T
        Dim oFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim oStream As IO.MemoryStream

        ' Base64 decoding runs before the Try, so a malformed string throws FormatException.
        ' Errors from deserialization, or an InvalidCastException when the stored type is not T,
        ' also reach the caller, and Finally only closes the stream.
        oStream = New System.IO.MemoryStream(System.Convert.FromBase64String(sString))

        Try

            Return DirectCast(oFormatter.Deserialize(oStream), T)
        Finally
            If oStream IsNot Nothing Then
                oStream.Close()
            End If
        End Try
    End Function

End Class
Public Class DZCdata
    Public nSl As Decimal = 0
    Public nJe As Decimal = 0
End Class
