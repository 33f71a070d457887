Imports Newtonsoft.Json
Imports seaPosTableInfo

Namespace CxCritical

    ''' <summary>
    ''' One promotion open in a sale: its header Cst0 and its items Cst1 (lx "0" the first group,
    ''' lx "1" the second group).
    ''' </summary>
    Public Class Critical
        Public Cst0 As New cst0Info
        Public Cst1 As New List(Of cst1Info)
        ''' <summary>Quantity of each item that sale lines hold in this promotion (MakeCxOk).</summary>
        <JsonProperty> Private _Ok As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        <JsonIgnore> Friend Parent As Criticals

        ''' <summary>"MODE" gives the promotion mode (cxmode), "LX" its type (cxlx).</summary>
        Public Function GetCxMode(ByVal sKey As String) As String
            Select Case UCase(sKey)
                Case "MODE" : Return Cst0.cxmode.value.ToString
                Case "LX" : Return Cst0.cxlx.value.ToString
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' How many times the promotion can be taken from the quantities no promotion uses yet:
        ''' with isonce "Y" the first group is one pool, each set being selectspz × cxsl of any of
        ''' its items; otherwise each set needs cxsl of every item of the first group.
        ''' </summary>
        Public Function GetBs() As Integer
            Dim oRows As List(Of cst1Info) = Group("0")
            If oRows.Count = 0 Then Return 0
            If IsOnce() Then
                Dim nSets As Decimal = 0
                For Each o As cst1Info In oRows
                    nSets += CanUse(o.spno.value) / Cxsl(o)
                Next
                Return Int(nSets / SelectSpz())
            End If
            Return oRows.Min(Function(o) Int(CanUse(o.spno.value) / Cxsl(o)))
        End Function

        ''' <summary>
        ''' Fills oCx0SelectEd with the first-group items that nBs sets take (nSl) and their cxsl
        ''' (nCxsl), as far as the unused quantities reach; with isonce "Y" the items fill the pool
        ''' in order.
        ''' </summary>
        Public Sub MakeCanUseSl(ByVal nBs As Integer, ByVal oCx0SelectEd As List(Of Cx0Selected))
            oCx0SelectEd.Clear()
            Dim nLeft As Decimal = nBs * SelectSpz()
            For Each o As cst1Info In Group("0")
                Dim nSl As Decimal = Math.Min(CanUse(o.spno.value), If(IsOnce(), nLeft, nBs) * Cxsl(o))
                If IsOnce() Then nLeft -= nSl / Cxsl(o)
                If nSl > 0 Then oCx0SelectEd.Add(New Cx0Selected With {.sSpno = o.spno.value, .nSl = nSl, .nCxsl = Cxsl(o)})
            Next
        End Sub

        ''' <summary>A sale line took (nSl &gt; 0) or gave back (nSl &lt; 0) nSl of sSpno in this promotion.</summary>
        Public Sub MakeCxOk(ByVal sSpno As String, ByVal nSl As Decimal)
            Dim nHave As Decimal = 0
            _Ok.TryGetValue(sSpno, nHave)
            _Ok(sSpno) = nHave + nSl
        End Sub

        Friend Function IsUsed() As Boolean
            Return _Ok.Values.Any(Function(n) n <> 0)
        End Function

        ''' <summary>
        ''' The promotion's price (cxjg) of the item, from the second group first: a unit price, or
        ''' for 整体优惠 the amount the lines change by, or for 赠送 the gift's amount; -9999 when the
        ''' item is not in the promotion.
        ''' </summary>
        Public Function GetSpnoCxJg(ByVal sSpno As String) As Decimal
            Dim o As cst1Info = If(Find("1", sSpno), Find("0", sSpno))
            If o Is Nothing Then Return -9999
            Return CDec(o.cxjg.value)
        End Function

        Public Function GetCst0SpnoCxsl(ByVal sSpno As String) As Decimal
            Dim o As cst1Info = Find("0", sSpno)
            Return If(o Is Nothing, 0D, CDec(o.cxsl.value))
        End Function

        Public Function GetCst1SpnoCxsl(ByVal sSpno As String) As Decimal
            Dim o As cst1Info = Find("1", sSpno)
            Return If(o Is Nothing, 0D, CDec(o.cxsl.value))
        End Function

        Public Function SpInCst0(ByVal sSpno As String) As Boolean
            Return Find("0", sSpno) IsNot Nothing
        End Function

        Public Function SpInCst1(ByVal sSpno As String) As Boolean
            Return Find("1", sSpno) IsNot Nothing
        End Function

        Private Function Find(ByVal sLx As String, ByVal sSpno As String) As cst1Info
            Return Cst1.Find(Function(o) o.lx.value.ToString = sLx AndAlso UCase(o.spno.value.ToString) = UCase(sSpno))
        End Function

        ''' <summary>The items of a group, each item once.</summary>
        Private Function Group(ByVal sLx As String) As List(Of cst1Info)
            Return (From o In Cst1 Where o.lx.value.ToString = sLx Group By s = UCase(o.spno.value.ToString) Into g = Group Select g.First).ToList
        End Function

        Private Function IsOnce() As Boolean
            Return UCase(Cst0.isonce.value.ToString) = "Y"
        End Function

        Private Function SelectSpz() As Decimal
            Return Math.Max(1D, CDec(Cst0.selectspz.value))
        End Function

        Private Shared Function Cxsl(ByVal o As cst1Info) As Decimal
            Return If(CDec(o.cxsl.value) > 0, CDec(o.cxsl.value), 1D)
        End Function

        ''' <summary>The ledger's canusesl of the item; 0 without a row.</summary>
        Private Function CanUse(ByVal sSpno As String) As Decimal
            If Parent Is Nothing OrElse Parent.UseTable Is Nothing Then Return 0
            For Each r As DataRow In Parent.UseTable.Rows
                If UCase(r("spno").ToString) = UCase(sSpno) Then Return CDec(r("canusesl"))
            Next
            Return 0
        End Function
    End Class

    ''' <summary>A promotion header (cst0).</summary>
    <Serializable()> Public Class cst0Info
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("cst0", "selectspz")
        End Sub
        Public Property id As InfoBase
        Public Property cxmode As InfoBase
        Public Property cxlx As InfoBase
        Public Property isonce As InfoBase
        Public Property selectspz As InfoBase
    End Class

    ''' <summary>An item of a promotion (cst1): its group lx, quantity per set, price and position.</summary>
    <Serializable()> Public Class cst1Info
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("cst1", "cxsl,cxjg,xpoint")
        End Sub
        Public Property id As InfoBase
        Public Property lx As InfoBase
        Public Property spno As InfoBase
        Public Property cxsl As InfoBase
        Public Property cxjg As InfoBase
        Public Property xpoint As InfoBase
    End Class

End Namespace
