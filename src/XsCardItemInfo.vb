Imports VipTableInfo

''' <summary>
''' Holds the member data used during a sale: the card, its business group, several lists and the
''' points tables. MakeInfoByDataSet fills everything from a DataSet, matching tables by name
''' without regard to case. It copies the tables it keeps and then disposes the DataSet. Only Card
''' is kept in the INI file through SaveToFile and LoadFromfile, so the other fields must be rebuilt
''' from a DataSet. Q_Z records which table supplied the card: "O" for VIP_PQ_LISTS and "Z" for
''' CARD.
''' </summary>
<Serializable()> Public Class XsCardItemInfo
    Private _Vip_Jf_Use As DataTable = Nothing
    Private _Vip_Jf_Lw As DataTable = Nothing
    Private _Vip_Jf_Fb As DataTable = Nothing
    Private _Card As cardInfo = Nothing
    Private _Yw_Group As Yw_GroupInfo = Nothing
    Private _Yw_Lists As New List(Of Yw_ListsInfo)()
    Private _Vip_Lw_Lists As New List(Of Vip_Lw_ListsInfo)()
    Private _Vip_Xz_Lists As New List(Of Vip_Xz_ListsInfo)()
    Private _spGroupmx As DataTable = Nothing
    Private _spGroupMx2 As DataTable = Nothing

    ''' <summary>
    ''' Starts as "Z", the same value the CARD table sets.
    ''' </summary>
    Private _Q_Z As String = "Z"


    Private _JzYw_List As Yw_ListsInfo = Nothing

    ''' <summary>
    ''' Declares three elements, indices 0 to 2, until MakeInfoByDataSet replaces it with the
    ''' caller's array.
    ''' </summary>
    Private _VipId(2) As String

    '---------------------------
    Public ReadOnly Property Vip_Jf_Use() As DataTable
        Get
            Return _Vip_Jf_Use
        End Get
    End Property

    Public ReadOnly Property Vip_Jf_Lw() As DataTable
        Get
            Return _Vip_Jf_Lw
        End Get
    End Property

    Public ReadOnly Property Vip_Jf_FB() As DataTable
        Get
            Return _Vip_Jf_Fb
        End Get
    End Property


    ''' <summary>
    ''' Returns the stored array itself, so changing its elements changes the ids held here.
    ''' </summary>
    Public ReadOnly Property VipId() As String()
        Get
            Return _VipId
        End Get
    End Property


    Public ReadOnly Property spGroupmx() As DataTable
        Get
            Return _spGroupmx
        End Get
    End Property
    Public ReadOnly Property spGroupMx2() As DataTable
        Get
            Return _spGroupMx2
        End Get
    End Property
    Public ReadOnly Property Vip_Xz_Lists() As List(Of Vip_Xz_ListsInfo)
        Get
            Return _Vip_Xz_Lists
        End Get
    End Property
    Public ReadOnly Property Vip_Lw_Lists() As List(Of Vip_Lw_ListsInfo)
        Get
            Return _Vip_Lw_Lists
        End Get
    End Property

    Public ReadOnly Property Yw_lists() As List(Of Yw_ListsInfo)
        Get
            Return _Yw_Lists
        End Get
    End Property


    ''' <summary>
    ''' A group named Gold with id 3 gives "Gold(3)"; with no group the result is empty.
    ''' </summary>
    Public Function GetYwGroupName() As String
        If _Yw_Group Is Nothing Then
            Return ""
        Else
            Return _Yw_Group.name.value + "(" + _Yw_Group.id.value + ")"
        End If
    End Function


    Public Property Q_Z() As String
        Get
            Return _Q_Z
        End Get
        Set(value As String)
            _Q_Z = value
        End Set
    End Property

    Public Property Card() As cardInfo
        Get
            Return _Card
        End Get
        Set(value As cardInfo)
            _Card = value
        End Set
    End Property


    Public Property Yw_Group() As Yw_GroupInfo
        Get
            Return _Yw_Group
        End Get
        Set(value As Yw_GroupInfo)
            _Yw_Group = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces whatever lists are held with this single entry.
    ''' </summary>
    Public Sub AddJzYw_List(ByVal oList As Yw_ListsInfo)
        _Yw_Lists.Clear()
        _Yw_Lists.Add(oList)
    End Sub
    '------------------------------
    Public Sub SaveToFile(ByVal sFile As String, ByVal nIndex As Integer)
        Dim sVal As String = IxdeTroTools.GetSaveString(Me.Card, "*")
        Dim sKey As String = "Card_" & nIndex.ToString()
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, "CardItems", sKey, sVal)
    End Sub

    Public Sub LoadFromfile(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String)
        Dim sVal As String = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(sFile, sSection, sKey, "")
        If sVal.Trim() <> "" Then
            ' A blank value leaves _Card as it was.
            IxdeTroTools.SetValueFromString(sVal, _Card)
        End If
    End Sub

    Public Function MakeInfoByDataSet(ByVal VipDataSet As System.Data.DataSet, ByVal sVIpId() As String) As Boolean
        ' The points tables are reset so that any table missing from this DataSet reads as
        ' Nothing. Card, group, lists and spGroupmx keep their earlier values when their tables
        ' are absent.
        _Vip_Jf_Use = Nothing
        _Vip_Jf_Lw = Nothing
        _Vip_Jf_Fb = Nothing
        _VipId = sVIpId
        For Each dTable As DataTable In VipDataSet.Tables
            ' Table names not listed here are ignored. If both VIP_PQ_LISTS and CARD are present,
            ' the one later in Tables decides _Card and _Q_Z.
            Select Case UCase(dTable.TableName)
                Case "VIP_PQ_LISTS"
                    _Card = New cardInfo()
                    ' Only the first row is read; an empty table raises IndexOutOfRangeException.
                    _Card.id.value = dTable.Rows(0)("id")
                    _Card.mc.value = "票券"
                    _Q_Z = "O"
                Case "CARD"
                    _Card = New cardInfo()
                    _Card.Convert(dTable.Rows(0))
                    _Q_Z = "Z"
                Case "YW_GROUP"
                    _Yw_Group = New Yw_GroupInfo()
                    _Yw_Group.Convert(dTable.Rows(0))
                Case "YW_LISTS" 'Yw_lists  Yw_ListsInfo
                    ' Cleared first so that reloading replaces the list instead of adding to it.
                    _Yw_Lists.Clear()
                    Dim oYw_list As Yw_ListsInfo = Nothing
                    For Each row As DataRow In dTable.Rows
                        oYw_list = New Yw_ListsInfo()
                        oYw_list.Convert(row)
                        _Yw_Lists.Add(oYw_list)
                    Next

                Case "VIP_LW_LISTS" 'Vip_Lw_Lists  Vip_Lw_ListsInfo
                    _Vip_Lw_Lists.Clear()
                    Dim vipYw As Vip_Lw_ListsInfo = Nothing
                    For Each dr As DataRow In dTable.Rows
                        vipYw = New Vip_Lw_ListsInfo()
                        vipYw.Convert(dr)
                        _Vip_Lw_Lists.Add(vipYw)
                    Next dr
                Case "VIP_XZ_LISTS" 'Vip_Xz_Lists  Vip_Xz_ListsInfo
                    _Vip_Xz_Lists.Clear()
                    Dim vipxz As Vip_Xz_ListsInfo = Nothing
                    For Each dr As DataRow In dTable.Rows
                        vipxz = New Vip_Xz_ListsInfo()
                        vipxz.Convert(dr)
                        _Vip_Xz_Lists.Add(vipxz)
                    Next dr
                Case "SPGROUPMX" 'spGroupmx  DataTable
                    ' Copy gives a separate table whose data stays usable after VipDataSet is
                    ' disposed below.
                    _spGroupmx = dTable.Copy()
                Case "SPGROUPMX2" 'spGroupMx2  DataTable
                    _spGroupMx2 = dTable.Copy()
                Case "VIP_JF_USE" 'Vip_Jf_Use  DataTable
                    _Vip_Jf_Use = dTable.Copy()
                Case "VIP_JF_LW" 'Vip_Jf_Lw  DataTable
                    _Vip_Jf_Lw = dTable.Copy()
                Case "VIP_JF_FB" 'Vip_Jf_FB  DataTable
                    _Vip_Jf_Fb = dTable.Copy()
            End Select
        Next dTable
        ' The DataSet passed in is disposed here, so the caller must not use it after this call.
        VipDataSet.Dispose()
        Return True
    End Function

End Class
