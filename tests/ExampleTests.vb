Imports System.IO
Imports Xunit

''' <summary>The start: the example's own setup sells two items from a fresh folder and writes the sale.</summary>
Public Class ExampleTests

    <Fact>
    Public Sub Example_SellsPaysAndWritesTheSale()
        Dim sWork As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sWork)
        ' The arguments are the work folder and two lines. "0*00000001" sells quantity 0, which
        ' becomes 1, and "2*00000002" sells 2.
        Assert.Equal(0, Example.Program.Main({sWork, "0*00000001", "2*00000002"}))

        Dim oXs As New DbFactory.DbFactory(sWork, "XsNy.db")
        ' The sale totals 15.5: 12.00 for the two 00000002 at 6.00, plus 3.50 for 00000001.
        Assert.Equal(15.5, Val(oXs.RunOneOne("select sum(xsje) from xs where lsh = '000001'", "xs")))
        Assert.Equal(2.0, Val(oXs.RunOneOne("select xssl from xs where spno = '00000002'", "xs")))
        Assert.Equal(1.0, Val(oXs.RunOneOne("select xssl from xs where spno = '00000001'", "xs"))) ' SetXssl: 0 becomes 1
        Assert.Equal(15.5, Val(oXs.RunOneOne("select fkje from xsfk where fkfs = '现金结账'", "xsfk")))
        ' After sale 000001, Sale.Ini holds 2 as the next sale number.
        Assert.Equal("2", MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(Path.Combine(sWork, "Sale.Ini"), "PosPara", "lsh", ""))
        Assert.Contains("Chips 100g  2 x 6.00 = 12.00", File.ReadAllText(Path.Combine(sWork, "bin", "EscOut", "Receipt.txt")))
    End Sub

    <Fact>
    Public Sub TillDomain_BuildsTheEnginesForms()
        ' The till's forms are built in a separate AppDomain. Creating one form there shows its
        ' assembly loads, and the domain is unloaded afterwards.
        Dim oDomain As AppDomain = Example.Program.TillDomain(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")))
        Assert.NotNull(oDomain.CreateInstanceFromAndUnwrap(GetType(IxdeTro.frm_Get_Kargo_Id).Assembly.Location, GetType(IxdeTro.frm_Get_Kargo_Id).FullName))
        AppDomain.Unload(oDomain)
    End Sub
End Class
