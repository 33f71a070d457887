Imports System.IO
Imports MicrocodeShared.MicrocodeStrIoClass
Imports Xunit

''' <summary>The INI files that Sale.Ini and the saved sale rest on.</summary>
Public Class IniTests

    <Fact>
    Public Sub WriteThenRead_ChineseNamesAndKeyOrder()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "t.ini")
        ' A file that does not exist yet returns the default.
        Assert.Equal("默认", GetS.RIni(sFile, "销售数量控制", "门店组", "默认"))
        GetS.WIni(sFile, "销售数量控制", "门店组", "0001,0002")
        GetS.WIni(sFile, "PosPara", "lsh", "5")
        GetS.WIni(sFile, "销售数量控制", "第二", "x")
        ' Section and key names are matched without regard to case, so "6" replaces the "5"
        ' written under PosPara/lsh.
        GetS.WIni(sFile, "posPARA", "LSH", "6")
        Assert.Equal("0001,0002", GetS.RIni(sFile, "销售数量控制", "门店组", ""))
        Assert.Equal("6", GetS.RIni(sFile, "PosPara", "lsh", ""))
        ' Keys are counted and indexed from 0 in the order written; index 2 is past the end and
        ' gives "".
        Assert.Equal(2, Ini.NumKeys(sFile, "销售数量控制"))
        Assert.Equal("第二", Ini.GetKey(sFile, "销售数量控制", 1))
        Assert.Equal("", Ini.GetKey(sFile, "销售数量控制", 2))
    End Sub
End Class
