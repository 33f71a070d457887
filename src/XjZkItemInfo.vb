Imports seaPosTableInfo
Imports MicrocodeShared

''' <summary>
''' One cash discount entry (xsInfo), with an optional link to a GlobalSaleItem. SaveToFile writes
''' the discount to an INI key Xjzk_n, and writes the linked item's index, or -1 when there is none,
''' under a section with the same name plus _GlobalSale. LoadFromFile reads both back and finds the
''' index again in the GlobalSaleS passed in. SaveToMdb adds an insert statement to a command table
''' instead.
''' </summary>
<Serializable()> Public Class XjZkItemInfo
    Inherits XsFkItemBase

    Private _XjZk As New xsInfo()
    Public oGlobalSale As GlobalSaleItem = Nothing
    Public Property XjZk() As xsInfo
        Get
            Return _XjZk
        End Get
        Set(value As xsInfo)
            _XjZk = value
        End Set
    End Property

    Public Sub SaveToFile(ByVal sFile As String, ByVal nIndex As Integer)
        ' The timestamp is refreshed on every save path, so the stored time is the time of the
        ' latest save.
        _XjZk.SetDateTime()
        Dim sVal As String = IxdeTroTools.GetSaveString(Me.XjZk, "*")
        Dim sKey As String = "Xjzk_" & nIndex.ToString()
        Dim sKey2 As String = "GlobalSale_" & nIndex.ToString()

        MicrocodeStrIoClass.GetS.WIni(sFile, "XjZkItems", sKey, sVal)
        Dim nGmIndex As Integer = -1
        If Not oGlobalSale Is Nothing Then
            nGmIndex = oGlobalSale.GetMeIndex()
        End If
        MicrocodeStrIoClass.GetS.WIni(sFile, "XjZkItems_GlobalSale", sKey, nGmIndex.ToString())
    End Sub

    Public Sub SaveToMdb(ByVal dRunTable As DataTable)
        _XjZk.SetDateTime()
        If Not dRunTable Is Nothing Then
            Dim dr_save As DataRow
            dr_save = dRunTable.NewRow()
            dr_save("runsql") = _XjZk.InsertString("onlyid")
            dRunTable.Rows.Add(dr_save)
            ' The row carries only SQL text for later execution; AcceptChanges marks it Unchanged.
            dRunTable.AcceptChanges()
        End If
    End Sub

    Public Sub LoadFromFile(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal oGs As GlobalSaleS)
        Dim sValue As String = MicrocodeStrIoClass.GetS.RIni(sFile, sSection, sKey, "")
        If sValue.Trim() <> "" Then
            IxdeTroTools.SetValueFromString(sValue, _XjZk)
        End If
        sValue = MicrocodeStrIoClass.GetS.RIni(sFile, sSection & "_GlobalSale", sKey, "")
        ' A stored -1 means no link and fails this test. An index outside oGs.Items raises an
        ' error, which is caught, logged and shown, and oGlobalSale keeps its previous value.
        If Val(sValue) > -1 Then
            If oGs.Items.Count > 0 Then
                Try
                    oGlobalSale = oGs.Items.Item(CInt(Val(sValue)))
                Catch ex As Exception
                    XsSetInfo.WriteError(ex, "")
                    MsgBox(ex.Message())
                End Try

            End If
        End If
    End Sub


End Class
