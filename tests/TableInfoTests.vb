Imports Mono.Data.Sqlite
Imports seaPosTableInfo
Imports Xunit

''' <summary>The table-row classes: rows read from a DataRow, saved as insert text and read back.</summary>
Public Class TableInfoTests

    ''' <summary>
    ''' Convert must turn these DBNulls back into the row's values.
    ''' </summary>
    <Fact>
    Public Sub InsertString_RunsInSqliteAndReadsBackEqual()
        Dim o As New xsInfo
        ' Quotes, a statement break, a comment marker and non-ASCII text must be stored literally
        ' by the generated insert text.
        Dim sText As String = "O'Brien, 'x'); drop table xs; -- 中文"
        o.mc.value = sText
        o.xsje.value = 12.5D
        o.zkje.value = -0.5D
        Using cn As New SqliteConnection("Data Source=:memory:")
            cn.Open()
            ' The columns are named after every public property of xsInfo and have no types, so
            ' SQLite stores any value the insert gives it.
            Dim sCols As String = String.Join(",", GetType(xsInfo).GetProperties().Select(Function(p) p.Name))
            Using cmd As New SqliteCommand("create table xs(" & sCols & ")", cn)
                cmd.ExecuteNonQuery()
                cmd.CommandText = o.InsertString("onlyid", "", False, False)
                cmd.ExecuteNonQuery()
            End Using
            Dim dt As New DataTable
            Using da As New SqliteDataAdapter("select * from xs", cn)
                da.Fill(dt)
            End Using
            Dim r As New xsInfo
            r.Convert(dt.Rows(0))
            Assert.Equal(sText, r.mc.value)
            Assert.Equal(12.5D, CDec(r.xsje.value))
            ' The expected 13 is xsje 12.5 minus zkje -0.5.
            Assert.Equal(13D, CDec(r.getOldJe))
            ' onlyid was never set, so the test expects it to be filled with a GUID on the way to
            ' the database.
            Assert.True(Guid.TryParse(r.onlyid.value.ToString(), Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub Convert_MatchesNamesWithoutCase_SkipsAbsentColumns_CopiesBack()
        Dim dt As New DataTable
        ' Upper-case column names check that Convert matches property names without regard to
        ' case.
        dt.Columns.Add("SPNO")
        dt.Columns.Add("LSJ", GetType(Decimal))
        dt.Rows.Add("00000123", DBNull.Value)
        Dim o As New sc0Info
        o.mc.value = "kept"
        o.lsj.value = 9D
        o.Convert(dt.Rows(0))
        Assert.Equal("00000123", o.spno.value)
        ' A DBNull column becomes 0 rather than leaving the earlier 9.
        Assert.Equal(0D, o.lsj.value)
        ' No mc column exists, so mc keeps its earlier value.
        Assert.Equal("kept", o.mc.value)
        Dim dPrint As New DataTable
        dPrint.Columns.Add("mc")
        ' This column matches no property, and copying back must still succeed.
        dPrint.Columns.Add("{ROWID}")
        Dim dr As DataRow = dPrint.NewRow()
        o.Convert(o, dr)
        Assert.Equal("kept", dr("mc"))
    End Sub

    <Fact>
    Public Sub XmlSerializer_RoundTripsARow()
        Dim o As New xsInfo
        o.spno.value = "00000123"
        o.xsje.value = 3.3D
        ' The serializer reads its own output, so both directions use the same default namespace.
        Dim ser As New Xml.Serialization.XmlSerializer(GetType(xsInfo), "MyObj")
        Dim sw As New IO.StringWriter
        ser.Serialize(sw, o)
        Dim r As xsInfo = ser.Deserialize(New IO.StringReader(sw.ToString()))
        Assert.Equal("00000123", r.spno.value)
        Assert.Equal(3.3D, r.xsje.value)
    End Sub
End Class
