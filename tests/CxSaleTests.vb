Imports System.IO
Imports CxCritical
Imports seaPosTableInfo
Imports Xunit

''' <summary>
''' Item promotions in a sale: XsSetInfo over the engine, with the host's part (the current line is
''' the one just added; an offered promotion is taken with its second group as offered).
''' </summary>
Public Class CxSaleTests
    ''' <summary>
    ''' This is the sale under test, for store 0001.
    ''' </summary>
    Private ReadOnly oXs As New XsSetInfo("0001")
    ''' <summary>
    ''' Promotions raised through ECxAdded collect here; Sell takes each one at once.
    ''' </summary>
    Private ReadOnly oOffer As New List(Of Critical)
    ''' <summary>
    ''' Every promotion the sale ends through ECxDeleted is recorded here.
    ''' </summary>
    Private ReadOnly oEnded As New List(Of Critical)

    Public Sub New()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim sData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
        Dim Acc As New DbFactory.DbFactory(sDir, "Acc.db", Path.Combine(sData, "Acc.sql"))
        ' All ten items cost 10 in store 0001, so any amount other than 10 in Amounts comes from a
        ' promotion.
        Dim sSql As String = "insert into sc0(no1, spno, bz, mc, longmc, lsj) select '0001', s, s, s, s, 10 from (select 'A' s union select 'B' union select 'G' union select 'N' union select 'X' union select 'Z' union select 'Y' union select 'Q' union select 'M' union select 'O');"
        ' These cst0 rows set no store, dates or member flag, so nothing here keeps a promotion
        ' from applying.
        sSql &= "insert into cst0(id, cxmode) values('P1', '本身降价'), ('P2', '赠送'), ('P3', '第N个降价'), ('P4', '其他降价'), ('P5', '整体优惠'), ('P6', '够数全降价'), ('P7', '够数变金额');"
        ' xpoint numbers the second-group rows of one promotion as 1, 2. For P3 the rows are N at
        ' 10 and then N at 6.
        sSql &= "insert into cst1(id, lx, spno, cxsl, cxjg, xpoint) values('P1', '0', 'A', 1, 8, 0), ('P2', '0', 'B', 2, 0, 0), ('P2', '1', 'G', 1, 0, 0)," &
            "('P3', '0', 'N', 2, 0, 0), ('P3', '1', 'N', 1, 10, 1), ('P3', '1', 'N', 1, 6, 2), ('P4', '0', 'X', 1, 0, 0), ('P4', '1', 'Z', 1, 5, 0), ('P5', '0', 'Y', 2, -2, 0)," &
            "('P6', '0', 'Q', 2, 0, 0), ('P6', '1', 'Q', 1, 10, 1), ('P6', '1', 'Q', 1, 7, 2), ('P7', '0', 'M', 2, 0, 0), ('P7', '1', 'M', 1, 10, 1), ('P7', '1', 'M', 1, 15, 2)"
        Acc.RunSqlIud(sSql)
        ' Each test starts with default parameters and a new key.
        oXs.XsUse = New XsUseInfo With {.Para = New ParaInfoClass.ParaInfo, .NowKey = New SkyCodeInfo}
        oXs.SetAcc(Acc, New DbFactory.DbFactory(sDir, "AccXs.db", Path.Combine(sData, "AccXs.sql")) With {.SharedFile = Path.Combine(sDir, "XsShared.db")})
        oXs.cstTimeTab = Acc.GetDataTable("select * from csttime", "csttime")
        ' This is the host's part: the line just added becomes NowXs, the current line the engine
        ' works on.
        AddHandler oXs.XsItemAdded, Sub(x) oXs.NowXs = x
        AddHandler oXs.ECxAdded, Sub(c, i, n, b) oOffer.Add(c)
        AddHandler oXs.ECxDeleted, Sub(c) oEnded.Add(c)
    End Sub

    Private Sub Sell(ByVal ParamArray sCodes() As String)
        For Each sCode As String In sCodes
            ' "Y*2" sells 2 of Y on one line.
            oXs.XsUse.Xssl = Val(Mid(sCode & "*1", InStr(sCode & "*", "*") + 1))
            oXs.XsUse.Text = Split(sCode, "*")(0)
            Assert.Equal("OK", oXs.AddSp())
            ' The loop walks a copy, because oOffer is emptied inside it.
            For Each oCx As Critical In oOffer.ToList
                oOffer.Remove(oCx)
                Dim oCx0 As New List(Of Cx0Selected)
                ' Every available set is taken (GetBs), with the second group as cst1 offers it:
                ' each lx '1' row at its own quantity and price.
                oCx.MakeCanUseSl(oCx.GetBs, oCx0)
                oXs.StartCx(oCx, oCx0, oCx.Cst1.Where(Function(o) o.lx.value = "1").Select(Function(o) New Cx1Selected With {
                    .sSpno = o.spno.value, .nSl = o.cxsl.value, .nCxsl = o.cxsl.value, .nMoney = o.cxjg.value, .nXpoint = o.xpoint.value}).ToList)
            Next
        Next
    End Sub

    Private Function Amounts() As String
        ' Each entry is the item code followed by its amount with at most two decimals, for
        ' example "A8".
        Return String.Join(" ", oXs.XsItems.Select(Function(x) x.Xs.spno.value & CDec(x.Xs.xsje.value).ToString("0.##")))
    End Function

    <Fact>
    Public Sub ItemsInAPromotionGetItsPriceOrGift_OthersDoNot()
        Sell("O", "A", "B", "B", "N", "N", "Z", "X", "Y*2", "Q", "Q", "M", "M")
        ' Worked amounts: Y*2 is 20 less P5's 2, giving 18. Z was sold before X, yet it gets 5
        ' once X opens P4. The second N and the second M take their xpoint 2 price, and both Q
        ' lines drop to 7.
        Assert.Equal("O10 A8 B10 B10 G0 N10 N6 Z5 X10 Y18 Q7 Q7 M10 M5", Amounts())
    End Sub

    <Fact>
    Public Sub RemovingTheItemEndsItsPromotion()
        Sell("O", "A")
        ' The first cancel undoes the promotion's price, the second removes the line.
        oXs.DeleteSp("CHANGE")
        Assert.Equal("O10 A10", Amounts())
        oXs.DeleteSp("CHANGE")
        Assert.Equal("O10", Amounts())
        ' Ending the promotion raises ECxDeleted once, for P1.
        Assert.Equal("本身降价", oEnded.Single.GetCxMode("MODE"))
        Assert.Empty(oXs.Critical.Items)
    End Sub
End Class
