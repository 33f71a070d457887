Imports Mono.Data.Sqlite

Namespace DbFactory

    ''' <summary>
    ''' One SQLite database with up to three stores that SetMode picks between (IAccSqliteInterFace.
    ''' E_SetMode): 0 the file DbName in the folder Path, 1 LocalFile and 2 SharedFile; an empty
    ''' LocalFile or SharedFile means the file in Path. A store that does not exist yet is created
    ''' from the SQL in SchemaFile when it is first opened, if SchemaFile is set. Calls between
    ''' Open and Close share one connection while the mode stays on the opened store; other calls
    ''' open and close their own. Errors are thrown to the caller. The store puts its own date and time
    ''' in place of the tokens '@CHGDATE@' and '@CHGTIME@' in the SQL it runs.
    ''' </summary>
    Public Class DbFactory

        Public Enum DbType
            Sqlite
            Ini
        End Enum

        Public meType As DbType = DbType.Sqlite
        Public Path As String
        Public DbName As String
        Public LocalFile As String = ""
        Public SharedFile As String = ""
        Public SchemaFile As String = ""

        Private nMode As Integer = 0
        Private oCn As SqliteConnection = Nothing
        Private sCnFile As String = ""

        Public Sub New(ByVal sPath As String, ByVal sDbName As String, Optional ByVal sSchemaFile As String = "")
            Path = sPath
            DbName = sDbName
            SchemaFile = sSchemaFile
        End Sub

        Public Sub SetMode(ByVal eMode As IAccSqliteInterFace.E_SetMode)
            nMode = eMode
        End Sub

        ''' <summary>The file of the store the current mode picks.</summary>
        Private Function NowFile() As String
            Dim sFile As String = If(nMode = 1, LocalFile, If(nMode = 2, SharedFile, ""))
            If sFile = "" Then sFile = IO.Path.Combine(Path, DbName)
            Return sFile
        End Function

        Public Function CheckDbisExists() As Boolean
            Return IO.File.Exists(NowFile())
        End Function

        Public Sub Open()
            Close()
            sCnFile = NowFile()
            oCn = Connect(sCnFile)
        End Sub

        Public Sub Close()
            If oCn IsNot Nothing Then oCn.Dispose()
            oCn = Nothing
        End Sub

        Private Function Connect(ByVal sFile As String) As SqliteConnection
            Dim bNew As Boolean = Not IO.File.Exists(sFile)
            Dim oC As New SqliteConnection("Data Source=" & sFile)
            oC.Open()
            If bNew AndAlso SchemaFile <> "" Then
                Using oCmd As New SqliteCommand(IO.File.ReadAllText(SchemaFile), oC)
                    oCmd.ExecuteNonQuery()
                End Using
            End If
            Return oC
        End Function

        Private Function Use(Of T)(ByVal fWork As Func(Of SqliteConnection, T)) As T
            If oCn IsNot Nothing AndAlso sCnFile = NowFile() Then Return fWork(oCn)
            Using oC As SqliteConnection = Connect(NowFile())
                Return fWork(oC)
            End Using
        End Function

        ''' <summary>Runs a batch of ';'-separated SELECTs; result set i is named sNames(i).</summary>
        Public Function getDataSet(ByVal sSql As String, ByVal sNames As String()) As DataSet
            Return Use(Function(oC)
                           Dim oSet As New DataSet
                           Using oDa As New SqliteDataAdapter(sSql, oC)
                               oDa.Fill(oSet)
                           End Using
                           For i As Integer = 0 To Math.Min(sNames.Length, oSet.Tables.Count) - 1
                               oSet.Tables(i).TableName = sNames(i)
                           Next
                           Return oSet
                       End Function)
        End Function

        Public Function GetDataTable(ByVal sSql As String, ByVal sName As String) As DataTable
            Return getDataSet(sSql, {sName}).Tables(0)
        End Function

        ''' <summary>The first cell of the first row as text; "" when there is no row.</summary>
        Public Function RunOneOne(ByVal sSql As String, ByVal sName As String) As String
            Dim oTab As DataTable = GetDataTable(sSql, sName)
            If oTab.Rows.Count = 0 Then Return ""
            Return oTab.Rows(0)(0).ToString
        End Function

        Public Sub RunSqlIud(ByVal sSql As String)
            Use(Function(oC)
                    Using oCmd As New SqliteCommand(StoreTime(sSql), oC)
                        Return oCmd.ExecuteNonQuery()
                    End Using
                End Function)
        End Sub

        ''' <summary>The server date and time tokens become the store's own date and time.</summary>
        Private Shared Function StoreTime(ByVal sSql As String) As String
            Return sSql.Replace("'@CHGDATE@'", "date('now','localtime')").Replace("'@CHGTIME@'", "time('now','localtime')")
        End Function

        Public Function CheckTableExist(ByVal sTable As String) As Boolean
            Return Use(Function(oC)
                           Using oCmd As New SqliteCommand("select count(*) from sqlite_master where type='table' and lower(name)=lower(@n)", oC)
                               oCmd.Parameters.AddWithValue("@n", sTable)
                               Return CLng(oCmd.ExecuteScalar()) > 0
                           End Using
                       End Function)
        End Function

        ''' <summary>An empty table of statements for RunSqlMore: one String column runsql.</summary>
        Public Function CreateRunSqlTable() As DataTable
            Dim oTab As New DataTable("runsql")
            oTab.Columns.Add("runsql", GetType(String))
            Return oTab
        End Function

        ''' <summary>
        ''' Runs every runsql row in one transaction: all are kept, or on an error none are and the
        ''' error is thrown.
        ''' </summary>
        Public Function RunSqlMore(ByVal oTab As DataTable) As Boolean
            Return Use(Function(oC)
                           Using oTr As SqliteTransaction = oC.BeginTransaction()
                               Try
                                   For Each oRow As DataRow In oTab.Rows
                                       Using oCmd As New SqliteCommand(StoreTime(oRow("runsql").ToString), oC, oTr)
                                           oCmd.ExecuteNonQuery()
                                       End Using
                                   Next
                                   oTr.Commit()
                               Catch
                                   oTr.Rollback()
                                   Throw
                               End Try
                           End Using
                           Return True
                       End Function)
        End Function

    End Class

End Namespace
