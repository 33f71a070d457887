Imports Mono.Data.Sqlite

''' <summary>SQL of the tests, run on a SQLite file with its values given as @p0, @p1 … .</summary>
Friend Module Sql
    ''' <summary>The first cell of the first row as text; "" when there is none.</summary>
    Public Function Run(sFile As String, sSql As String, ParamArray oPars() As Object) As String
        Using c As New SqliteConnection("Data Source=" & sFile), cmd As New SqliteCommand(sSql, c)
            c.Open()
            For i As Integer = 0 To oPars.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, oPars(i))
            Next
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function
End Module
