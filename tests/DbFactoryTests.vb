Imports System.IO
Imports Xunit

''' <summary>DbFactory over real SQLite files made from the shipped schema (src/Data).</summary>
Public Class DbFactoryTests

    ''' <summary>
    ''' Each call makes a new temp folder and a database built from the named schema script.
    ''' </summary>
    Private Shared Function NewDb(ByVal sSchema As String) As DbFactory.DbFactory
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return New DbFactory.DbFactory(sDir, sSchema & ".db", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", sSchema & ".sql"))
    End Function

    <Fact>
    Public Sub ItemLookupBatch_ReturnsItsFiveNamedTables()
        Dim Acc As DbFactory.DbFactory = NewDb("Acc")
        Acc.RunSqlIud("insert into sc0(no1, spno, bz, mc, lsj) values('0001', '00000007', '690007', 'Tea', 3.5);" &
                      "insert into tmz(bz, spno, dysl, yhje, ms) values('BOX7', '00000007', 6, 1.5, 'Tea x6')")
        ' The file is opened in the _READ_ONLY_ZIP_SQLITE mode, and the mode is set back to 0
        ' before the batch runs.
        Acc.SetMode(seaAccessClass.IAccSqliteInterFace.E_SetMode._READ_ONLY_ZIP_SQLITE)
        Assert.True(Acc.CheckDbisExists())
        Acc.Open()
        Acc.SetMode(0)
        ' The batch of XsSetInfo.ScanAndStates.vb ScanSp, for the bundle code BOX7 in store 0001.
        Dim sql As String = "select  sc from sky where sc='!@#!' limit 0,1;"
        sql &= "select * from sc0 where bz='BOX7' and no1='0001' limit 0,1;"
        sql &= "select  * from tmz where bz='BOX7' limit 0,1;"
        sql &= "select  * from sc0 where spno=(select  spno from tmz where bz='BOX7' limit 0,1 ) and no1='0001' limit 0,1;"
        sql &= "select   * from sc0 where spno='0000BOX7' and no1='0001' limit 0,1"
        ' The names are given to the result tables in the order of the five statements.
        Dim ds As DataSet = Acc.getDataSet(sql, {"Sky", "bz", "tmz", "tmzspno", "spno"})
        Acc.Close()
        Assert.Equal({"Sky", "bz", "tmz", "tmzspno", "spno"}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray())
        ' BOX7 is neither an item barcode nor the item code '0000BOX7', so bz and spno are empty.
        ' tmz finds the bundle, and tmzspno follows its spno to item 00000007.
        Assert.Equal({0, 0, 1, 1, 0}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.Rows.Count).ToArray())
        Assert.Equal("6", ds.Tables("tmz").Rows(0)("dysl").ToString)
        Assert.Equal("Tea", ds.Tables("tmzspno").Rows(0)("mc").ToString)
        ' 115 is the column count of sc0 in the shipped schema, so changing that table changes
        ' this number.
        Assert.Equal(115, ds.Tables("bz").Columns.Count)
    End Sub

    <Fact>
    Public Sub RunSqlMore_KeepsAllOrNone()
        Dim AccXs As DbFactory.DbFactory = NewDb("AccXs")
        ' CreateRunSqlTable gives a table with a RunSql column. Rows can be added by value array
        ' or by column name.
        Dim dRun As DataTable = AccXs.CreateRunSqlTable
        dRun.Rows.Add(New Object() {"insert into xs(onlyid, spno) values('a', '1')"})
        Dim oRow As DataRow = dRun.NewRow
        oRow("RunSql") = "insert into xsfk(onlyid, fkje) values('a', 2)"
        dRun.Rows.Add(oRow)
        dRun.Rows.Add(New Object() {"insert into xs(onlyid, spno) values('a', '2')"})
        ' The third statement fails, and the "00" after it shows the first two were rolled back
        ' too.
        Assert.ThrowsAny(Of Exception)(Function() AccXs.RunSqlMore(dRun))
        Assert.Equal("00", AccXs.RunOneOne("select count(*) from xs", "V") & AccXs.RunOneOne("select count(*) from xsfk", "V"))
        dRun.Rows.RemoveAt(2)
        ' Without the failing row, both statements commit together.
        Assert.True(AccXs.RunSqlMore(dRun))
        Assert.Equal("11", AccXs.RunOneOne("select count(*) from xs", "V") & AccXs.RunOneOne("select count(*) from xsfk", "V"))
    End Sub

    <Fact>
    Public Sub SetMode_SwitchesStore()
        Dim AccXs As DbFactory.DbFactory = NewDb("AccXs")
        ' The shared store lives next to AccXs, and its file does not exist until the first write
        ' in XsShared mode.
        AccXs.SharedFile = Path.Combine(AccXs.Path, "XsShared.db")
        AccXs.SetMode(IAccSqliteInterFace.E_SetMode.driver_open_mode)
        AccXs.Open()
        AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsShared)
        Assert.False(AccXs.CheckDbisExists())
        AccXs.RunSqlIud("insert into xs_canc(id) values('c1')")
        Assert.True(AccXs.CheckDbisExists())
        AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
        ' The row written in XsShared mode is not seen in XsNy mode, but SetMode(2) reads it.
        Assert.Equal("0", AccXs.RunOneOne("select count(*) from xs_canc", "V"))
        AccXs.SetMode(2)
        Assert.Equal("1", AccXs.RunOneOne("select count(*) from xs_canc", "V"))
        AccXs.Close()
        ' After Close, CheckTableExist reports the AccXs schema: XsVipSub_u is there, while sc0
        ' belongs to Acc.
        Assert.True(AccXs.CheckTableExist("XsVipSub_u"))
        Assert.False(AccXs.CheckTableExist("sc0"))
    End Sub

End Class
