Imports System.IO
Imports CxCritical
Imports seaPosTableInfo
Imports Xunit

''' <summary>The item promotion engine over the shipped schema's cst0/cst1 and a sale's quantity ledger.</summary>
Public Class CxCriticalTests
    ''' <summary>
    ''' The engine serves store "0001", and each Sell passes "0001" as well. P6 lists only store
    ''' 0002, so it never opens here.
    ''' </summary>
    Private ReadOnly oCxs As New Criticals("0001")
    ''' <summary>
    ''' This is the sale's quantity ledger: one row per item code holding the quantity sold so far.
    ''' AddItem and MakeCxSl read it, so it must be updated before either call.
    ''' </summary>
    Private ReadOnly oUse As New DataTable("NOWUSE")
    Private ReadOnly oLog As New List(Of String)

    Public Sub New()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        ' Each test gets a new database in its own temp folder, built from the shipped Acc.sql.
        ' The promotions inserted below therefore never carry over between tests.
        Dim Acc As New DbFactory.DbFactory(sDir, "Acc.db", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Acc.sql"))
        ' In cst1, rows with lx '0' are the items that must be bought and rows with lx '1' are the
        ' second group (P2's gift G, P4's Z at 5). In cst0, P5 is for members only, P6 for store
        ' 0002 only, and P7 ends on 2000-01-01, so item C meets none of them without a member.
        Acc.RunSqlIud("insert into cst0(id, no1, ny1, ny2, cxmode, isonce, selectspz, ifvip) values" &
            "('P1', '0001,0002', '2000-01-01', '2999-12-31', '本身降价', '', 0, '')," &
            "('P2', 'ALL', '', '', '赠送', '', 0, '')," &
            "('P3', '', '', '', '整体优惠', 'Y', 2, '')," &
            "('P4', '', '', '', '其他降价', '', 0, '')," &
            "('P5', '', '', '', '本身降价', '', 0, 'Y')," &
            "('P6', '0002', '', '', '本身降价', '', 0, '')," &
            "('P7', '', '', '2000-01-01', '本身降价', '', 0, '');" &
            "insert into cst1(id, lx, spno, cxsl, cxjg) values('P1', '0', 'A', 1, 8), ('P2', '0', 'B', 2, 0), ('P2', '1', 'G', 1, 0)," &
            "('P3', '0', 'X', 1, -10), ('P3', '0', 'Y', 1, -10), ('P4', '0', 'X', 1, 0), ('P4', '0', 'Y', 2, 0), ('P4', '1', 'Z', 1, 5)," &
            "('P5', '0', 'C', 1, 1), ('P6', '0', 'C', 1, 1), ('P7', '0', 'C', 1, 1)")
        ' The engine loads its promotions from Acc here, so this must run before any Sell.
        oCxs.SetDataTable(Acc)
        oUse.Columns.Add("spno", GetType(String))
        oUse.Columns.Add("canusesl", GetType(Decimal))
        ' The handlers write each event into oLog, in order. That lets each Sell return a trace
        ' such as "Start,Added P1 1/1 False,ShowEnd".
        AddHandler oCxs._Cst0Start, Sub() oLog.Add("Start")
        AddHandler oCxs._Cst0Added, Sub(c, i, n, b) oLog.Add("Added " & c.Cst0.id.value & " " & i & "/" & n & " " & b)
        AddHandler oCxs._Cst0ShowEnd, Sub() oLog.Add("ShowEnd")
        AddHandler oCxs._Cst0HaveD, Sub(c) oLog.Add("HaveD " & c.Cst0.id.value)
        AddHandler oCxs._Cst0Changed, Sub(c) oLog.Add("Changed " & c.Cst0.id.value)
        AddHandler oCxs._Cst0Deleted, Sub(c) oLog.Add("Deleted " & c.Cst0.id.value)
        AddHandler oCxs._MakeCxslAfter, Sub() oLog.Add("After")
    End Sub

    ''' <summary>Sells nSl of sSpno as XsSetInfo does: the ledger first, then the engine.</summary>
    Private Function Sell(ByVal sSpno As String, ByVal nSl As Decimal, Optional ByVal bVip As Boolean = False) As String
        ' The log is cleared first so that the returned string holds only this sale's events.
        oLog.Clear()
        Dim r As DataRow = oUse.Rows.Cast(Of DataRow).FirstOrDefault(Function(x) x("spno") = sSpno)
        ' An item's first sale adds a ledger row; later sales add to its canusesl. For example,
        ' selling B twice leaves one B row holding 2.
        If r Is Nothing Then oUse.Rows.Add(sSpno, nSl) Else r("canusesl") += nSl
        oCxs.AddItem("0001", sSpno, nSl, oUse, bVip)
        Return String.Join(",", oLog)
    End Function

    <Fact>
    Public Sub AnItemOpensOnlyThePromotionsItMeets()
        ' C is only in promotions for members, for another store, or out of date.
        Assert.Equal("", Sell("C", 1))
        Assert.Equal("Start,Added P1 1/1 False,ShowEnd", Sell("A", 1))
        Dim P1 As Critical = oCxs.Items(0)
        ' GetSpnoCxJg gives -9999 for an item that is not in the promotion, here C in P1.
        Assert.Equal({"本身降价", 8D, -9999D}, {P1.GetCxMode("MODE"), P1.GetSpnoCxJg("A"), P1.GetSpnoCxJg("C")})
        ' The gift needs 2 of B: one B only belongs to the promotion.
        Assert.Equal("HaveD P2", Sell("B", 1))
        Assert.Equal("Start,Added P2 1/1 False,ShowEnd", Sell("B", 1))
        Dim P2 As Critical = oCxs.Items(1)
        Assert.Equal({1D, 0D, 1D}, {P2.GetBs, P2.GetSpnoCxJg("G"), P2.GetCst1SpnoCxsl("G")})
        Dim oCx0 As New List(Of Cx0Selected)
        ' MakeCanUseSl lists the lines that the requested sets use. Each entry is the code, the
        ' quantity sold and the quantity per set: "B 2 2".
        P2.MakeCanUseSl(P2.GetBs, oCx0)
        Assert.Equal("B 2 2", String.Join(";", oCx0.Select(Function(o) o.sSpno & " " & o.nSl & " " & o.nCxsl)))
        ' Another A offers the open promotion again.
        Assert.Equal("Start,Added P1 1/1 True,ShowEnd", Sell("A", 1))
        ' With the member flag set, P5 opens for the same C that opened nothing before.
        Assert.Equal("Start,Added P5 1/1 False,ShowEnd", Sell("C", 1, True))
    End Sub

    <Fact>
    Public Sub TimesTaken_PoolOrEveryItemOfTheFirstGroup()
        ' After 3 X and 1 Y only P3 opens, since P4 needs 2 Y per set.
        Sell("X", 3)
        Sell("Y", 1)
        Dim P3 As Critical = oCxs.Items.Single
        ' P3 pools X and Y, 2 a set: 4 make 2 sets; P4 needs 1 X and 2 Y a set.
        Assert.Equal("P3 2", P3.Cst0.id.value & " " & P3.GetBs)
        Dim oCx0 As New List(Of Cx0Selected)
        ' One set takes its 2 units from X alone, which comes first in the group.
        P3.MakeCanUseSl(1, oCx0)
        Assert.Equal("X 2", String.Join(";", oCx0.Select(Function(o) o.sSpno & " " & o.nSl)))
        ' The second Y offers P3 again (True) and now meets P4: 1 X and 2 Y.
        Assert.Equal("Start,Added P3 1/2 True,Added P4 2/2 False,ShowEnd", Sell("Y", 1))
        ' P4's sets are the minimum over its items: X gives 3 / 1 = 3 and Y gives 2 / 2 = 1, so
        ' GetBs is 1.
        Assert.Equal({2D, 1D, 2D, 5D, -10D}, {P3.GetBs, oCxs.Items(1).GetBs, oCxs.Items(1).GetCst0SpnoCxsl("Y"), oCxs.Items(1).GetSpnoCxJg("Z"), P3.GetSpnoCxJg("Y")})
    End Sub

    <Fact>
    Public Sub APromotionLinesHoldStaysOpen_AndIsSavedInOrder()
        Sell("B", 2)
        Sell("A", 1)
        ' B opened P2 as Items(0) and A opened P1 as Items(1). MakeCxOk marks one A as taken by
        ' P1.
        oCxs.Items(1).MakeCxOk("A", 1)
        ' Ledger row 1 is A, because B was sold first.
        oUse.Rows(1)("canusesl") = 0
        oLog.Clear()
        ' With nothing of A left in the ledger, P1 is only reported Changed and not Deleted,
        ' because a line still holds it.
        oCxs.MakeCxSl("A", 0, oUse, True)
        Assert.Equal("Changed P1,After", String.Join(",", oLog))
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        oCxs.SaveToFile(sFile)
        Dim oBack As New Criticals("0001")
        ' Each promotion is saved under its own Critical_n section and loaded one section per
        ' call. Loading order sets the order of Items.
        oBack.LoadFromFile(sFile, "Criticals", "Critical_0")
        oBack.LoadFromFile(sFile, "Criticals", "Critical_1")
        Assert.Equal({"赠送", "本身降价"}, oBack.Items.Select(Function(c) c.GetCxMode("MODE")))
        oBack.MakeCxSl("A", -1, oUse, False)
        Assert.Equal(8D, oBack.Items(1).GetSpnoCxJg("A"))
        ' Releasing the line's hold with -1 lets the next MakeCxSl drop P1, which leaves only P2.
        oBack.Items(1).MakeCxOk("A", -1)
        oBack.MakeCxSl("A", -1, oUse, False)
        Assert.Equal(1, oBack.Items.Count)
    End Sub
End Class
