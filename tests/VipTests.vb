Imports System.IO
Imports Xunit

''' <summary>
''' Member business: items A (00000001, category 0101, price 10, member price 8) and
''' B (00000002, category 02, 20 and 15) are sold, then card C1 of group G is scanned through the
''' data server stand-in.
''' </summary>
Public Class VipTests

    ''' <summary>
    ''' The sale after the scan in mode sMode (JZ: at checkout); sSql fills G's yw_lists, vip_lw_lists
    ''' and vip_xz_lists.
    ''' </summary>
    Private Shared Function Sale(ByVal sSql As String, Optional ByVal sMode As String = "XS") As XsSetInfo
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim sData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
        Dim oPara As New ParaInfoClass.ParaInfo With {.WcfSetupFile = Path.Combine(sDir, "WcfSetup.Ini")}
        Call New GetWcfDataSet.AccWcfData(oPara.WcfSetupFile).Dispose()
        Call New DbFactory.DbFactory(sDir, "AccWcfData.db3").RunSqlIud(
            "insert into card(id, mc, pid) values('C1', 'Ann', 'G'); insert into yw_group values('G', 'Gold');" & sSql)
        Dim oAcc As New DbFactory.DbFactory(sDir, "Acc.db", Path.Combine(sData, "Acc.sql"))
        oAcc.RunSqlIud("insert into sc0(no1, spno, bz, flno, mc, lsj, hyj) values('0001', '00000001', 'A', '0101', 'A', 10, 8);" &
                       "insert into sc0(no1, spno, bz, flno, mc, lsj, hyj) values('0001', '00000002', 'B', '02', 'B', 20, 15)")
        oPara.Scno.Value = "0001"
        Dim oSet As New XsSetInfo("0001")
        oSet.XsUse = New XsUseInfo With {.Para = oPara, .NowKey = New SkyCodeInfo("0001", "", "1", "", "", "", "", "")}
        oSet.SetAcc(oAcc, New DbFactory.DbFactory(sDir, "XsNy.db", Path.Combine(sData, "AccXs.sql")))
        oSet.cstTimeTab = oAcc.GetDataTable("select * from csttime", "csttime")
        oSet.spCxGroupTab = oAcc.GetDataTable("select * from spgroupmx", "spgroupmx")
        For Each sBz As String In {"A", "B"}
            oSet.XsUse.Xssl = 1
            oSet.XsUse.Text = sBz
            oSet.AddSp()
        Next
        If sMode = "JZ" Then oSet.JZMore()
        oSet.ScanVip(sMode, "C1")
        Return oSet
    End Function

    Private Shared Function Amounts(ByVal oSet As XsSetInfo) As Decimal()
        Return oSet.XsItems.Select(Function(o) CDec(o.Xs.xsje.value)).ToArray()
    End Function

    <Fact>
    Public Sub MemberPrice_ExceptionLeavesItsItem_PointsOnBoth()
        Dim oSet As XsSetInfo = Sale("insert into yw_lists(pid, id, type) values('G', 'P', '价格.会员价');" &
            "insert into yw_lists(pid, id, type, valuefield, valuemain) values('G', 'J', '积分.消费', 10, '2');" &
            "insert into vip_lw_lists(pid, id, spno) values('G', 'P', '00000002')")
        Assert.Equal({8D, 20D}, Amounts(oSet))
        ' The exception names entry P only, so both lines earn points: Fix(28 / 10) * 2.
        Assert.Equal({"28:4"}, oSet.GetVipJf().ToArray())
        Assert.Equal(4D, oSet.XsUse.VipNowJf)
        ' A whole-sale percentage rebuilds each line's states and keeps the member price.
        oSet.XsUse.Text = "90"
        oSet.DpBfbZk(0, "ALL")
        Assert.Equal({7.2D, 18D}, Amounts(oSet))
    End Sub

    <Fact>
    Public Sub Discount_KeptToItsRestriction_AndNotTwice()
        Dim oSet As XsSetInfo = Sale("insert into yw_lists(pid, id, type, valuemain) values('G', 'Z', '折扣.九折', '90');" &
            "insert into yw_lists(pid, id, type, valuemain) values('G', 'Z2', '折扣.八折', '80');" &
            "insert into vip_xz_lists(pid, id, flno) values('G', '', '01')")
        ' Category 01 holds 0101; the second discount finds the line already discounted.
        Assert.Equal({9D, 20D}, Amounts(oSet))
    End Sub

    <Fact>
    Public Sub CardScannedAtCheckout_PaysWhatIsOwed()
        Dim oSet As XsSetInfo = Sale("insert into yw_lists(pid, id, type) values('G', 'S', '支付.储值')", "JZ")
        Dim oFk As XsfkItemInfo = Assert.Single(oSet.XsFkItems)
        Assert.Equal("C1 30 支付.储值", oFk.VipId & " " & oFk.Xsfk.fkje.value & " " & oFk.Vip.Yw_lists(0).type.value)
    End Sub
End Class
