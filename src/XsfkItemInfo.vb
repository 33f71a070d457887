Imports seaPosTableInfo

''' <summary>
''' One payment line (xsfkInfo), which may carry IC card properties and member data. VipId and VipFs
''' read through the member object and give empty text when it or its card is missing. SaveToFile
''' writes the payment to INI key Xsfk_n, and SaveToMdb adds an insert statement to a command table.
''' LoadFromfile restores only the payment values, so the IC and member objects must be set again.
''' </summary>
<Serializable()> Public Class XsfkItemInfo
    Inherits XsFkItemBase
    Private _XsFk As New xsfkInfo
    Private _OIC As ICCard_APP.ICProperty = Nothing
    Private _OVip As XsCardItemInfo = Nothing
    Public Property IC_Card_Property() As ICCard_APP.ICProperty
        Get
            Return _OIC
        End Get
        Set(value As ICCard_APP.ICProperty)
            _OIC = value
        End Set
    End Property

    Public Property Vip() As XsCardItemInfo
        Get
            Return _OVip
        End Get
        Set(value As XsCardItemInfo)
            _OVip = value
        End Set
    End Property


    ''' <summary>
    ''' Checks each level in turn so that a payment with no member, or a member with no card, gives
    ''' "" instead of raising an error.
    ''' </summary>
    Public ReadOnly Property VipId() As String
        Get
            If _OVip Is Nothing Then
                Return ""
            End If
            If _OVip.Card Is Nothing Then
                Return ""
            End If
            Return _OVip.Card.id.value
        End Get
    End Property

    Public ReadOnly Property VipFs() As String
        Get
            If _OVip Is Nothing Then
                Return ""
            End If
            Return _OVip.GetYwGroupName()
        End Get
    End Property

    Public Property Xsfk() As xsfkInfo
        Get
            Return _XsFk
        End Get
        Set(value As xsfkInfo)
            _XsFk = value
        End Set
    End Property

    Public Sub SaveToFile(ByVal sFile As String, ByVal nIndex As Integer)
        ' The timestamp is refreshed before the values are written, so the saved time is the time
        ' of the save.
        _XsFk.SetDateTime()
        Dim sVal As String = IxdeTroTools.GetSaveString(Me.Xsfk, "*")
        Dim sKey As String = "Xsfk_" & nIndex.ToString()
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, "XsfkItems", sKey, sVal)
    End Sub

    Public Sub SaveToMdb(ByVal dRunTable As DataTable)
        _XsFk.SetDateTime()
        ' SetDateTime has already run, so the timestamp changes even when no row is queued.
        If dRunTable Is Nothing Then
            Return
        End If
        Dim dr_save As DataRow
        dr_save = dRunTable.NewRow()
        ' DataTable column lookup ignores case when no exact match exists, so this reaches the
        ' same runsql column that XjZkItemInfo uses.
        dr_save("RunSql") = _XsFk.InsertString("onlyid")
        dRunTable.Rows.Add(dr_save)
        dRunTable.AcceptChanges()
    End Sub

    Public Sub LoadFromfile(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String)
        Dim sVal As String = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(sFile, sSection, sKey, "")
        If sVal.Trim() <> "" Then
            IxdeTroTools.SetValueFromString(sVal, _XsFk)
        End If
    End Sub

End Class
