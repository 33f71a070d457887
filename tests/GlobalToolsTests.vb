Imports Xunit

Public Class GlobalToolsTests

    <Fact>
    Public Sub GetCxPv_SplitsQuantityAndPadsCode()
        Dim sP As String = "", sV As String = ""
        ' The quantity comes before "*", and the code is padded with zeros to 8 digits.
        GetCxPv("3*123", sP, sV)
        Assert.Equal("3", sP)
        Assert.Equal("00000123", sV)
        ' Without "*", the quantity is 1.
        GetCxPv("45", sP, sV)
        Assert.Equal("1", sP)
        Assert.Equal("00000045", sV)
    End Sub

    <Fact>
    Public Sub CoverStringToLong_ExpandsRangesAndPads()
        ' Ranges are expanded and each number is padded to 4 digits: "1-3" gives 0001, 0002, 0003.
        Assert.Equal(New String() {"0001", "0002", "0003", "0007"}, CoverStringToLong("1-3,7").ToArray())
        ' A value that is not a number comes back unchanged.
        Assert.Equal(New String() {"ALL_"}, CoverStringToLong("ALL_").ToArray())
    End Sub

    <Fact>
    Public Sub CheckStrInList_MatchesRangeAllAndSuffix()
        ' "000002" matches 2 inside the range even though it is written with 6 digits.
        Assert.True(CheckStrInList("1-3,7", "000002"))
        Assert.False(CheckStrInList("1-3,7", "000005"))
        Assert.True(CheckStrInList("ALL", "999999"))
        ' A list that is Nothing matches nothing.
        Assert.False(CheckStrInList(CType(Nothing, List(Of String)), "1"))
    End Sub

    <Fact>
    Public Sub BcString_CountsChineseAsTwo()
        Assert.Equal("00000123", BcString("123", 8, "0"))
        ' Each Chinese character counts as two, so "中文" already fills 4 of the 6, and "H" puts the
        ' two spaces after it.
        Assert.Equal("中文  ", BcString("中文", 6, " ", "H"))
        ' CsV drops the apostrophe and wraps the text in single quotes.
        Assert.Equal("'ONeil'", CsV("O'Neil"))
    End Sub
End Class
