Imports Newtonsoft.Json
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace CxCritical

    ''' <summary>
    ''' The item promotions of one sale. SetDataTable reads the promotion tables cst0 (one header
    ''' per promotion) and cst1 (its items: lx 0 the first group, whose quantities start it, lx 1 the
    ''' second group, which it discounts or gives). AddItem and MakeCxSl hand over the sale's
    ''' quantity ledger (columns spno and canusesl: the quantity no promotion uses yet), from which
    ''' every promotion in Items works out how many times it can be taken (Critical.GetBs).
    ''' </summary>
    Public Class Criticals
        ''' <summary>A round of promotions that can be taken now begins.</summary>
        Public Event _Cst0Start()
        ''' <summary>
        ''' Promotion iNow of the iAll in this round can be taken now. dbIsOpened is True when the
        ''' sale already had it open (it is offered again), False when it has just started.
        ''' </summary>
        Public Event _Cst0Added(ByVal oCx As Critical, ByVal iNow As Integer, ByVal iAll As Integer, ByVal dbIsOpened As Boolean)
        ''' <summary>The round of promotions announced through _Cst0Added ends.</summary>
        Public Event _Cst0ShowEnd()
        ''' <summary>The item just added belongs to this promotion, which cannot be taken now.</summary>
        Public Event _Cst0HaveD(ByVal oCx As Critical)
        ''' <summary>A removed quantity changed this promotion, which stays in the sale.</summary>
        Public Event _Cst0Changed(ByVal oCx As Critical)
        ''' <summary>A removed quantity ended this promotion: it has left Items.</summary>
        Public Event _Cst0Deleted(ByVal oCx As Critical)
        Public Event _Cst0Clear()
        Public Event _MakeCxslAfter()

        Private _sNo1 As String
        Private _Items As New List(Of Critical)
        Private T0 As DataTable = Nothing
        Private T1 As DataTable = Nothing
        Friend UseTable As DataTable = Nothing

        Public Sub New(ByVal sNo1 As String)
            _sNo1 = sNo1
        End Sub

        ''' <summary>The promotions the sale has open, in the order they started.</summary>
        Public ReadOnly Property Items As List(Of Critical)
            Get
                Return _Items
            End Get
        End Property

        Public Sub SetDataTable(ByVal oAcc As DbFactory.DbFactory)
            T0 = oAcc.GetDataTable("select * from cst0", "cst0")
            T1 = oAcc.GetDataTable("select * from cst1", "cst1")
        End Sub

        ''' <summary>
        ''' sSpno has just been added to the sale (the ledger already counts it). Every promotion
        ''' in force for the store sScno (the sale's store when empty) that lists the item is looked
        ''' at: one that can be taken now is opened (kept in Items) and announced between
        ''' _Cst0Start and _Cst0ShowEnd; one that cannot raises _Cst0HaveD. A promotion marked
        ''' ifvip "Y" is for members only (have_vip).
        ''' </summary>
        Public Sub AddItem(ByVal sScno As String, ByVal sSpno As String, ByVal nSl As Decimal, ByVal oUseTable As DataTable, ByVal have_vip As Boolean)
            UseTable = oUseTable
            If T0 Is Nothing OrElse T1 Is Nothing Then Exit Sub
            If sScno = "" Then sScno = _sNo1
            Dim oAdd As New List(Of Critical), oOpened As New List(Of Boolean)
            Dim sIds = (From r As DataRow In T1.Rows Where UCase(r("spno").ToString) = UCase(sSpno) Select sId = r("id").ToString).Distinct()
            For Each sId As String In sIds
                Dim oHead As DataRow = (From r As DataRow In T0.Rows Where r("id").ToString = sId).FirstOrDefault
                If oHead Is Nothing OrElse Not InForce(oHead, sScno, have_vip) Then Continue For
                Dim oCx As Critical = _Items.Find(Function(c) c.Cst0.id.value.ToString = sId)
                Dim bOpened As Boolean = oCx IsNot Nothing
                If Not bOpened Then oCx = NewCritical(oHead, From r As DataRow In T1.Rows Where r("id").ToString = sId)
                If oCx.GetBs > 0 Then
                    If Not bOpened Then _Items.Add(oCx)
                    oAdd.Add(oCx)
                    oOpened.Add(bOpened)
                Else
                    RaiseEvent _Cst0HaveD(oCx)
                End If
            Next
            If oAdd.Count = 0 Then Exit Sub
            RaiseEvent _Cst0Start()
            For i As Integer = 0 To oAdd.Count - 1
                RaiseEvent _Cst0Added(oAdd(i), i + 1, oAdd.Count, oOpened(i))
            Next
            RaiseEvent _Cst0ShowEnd()
        End Sub

        ''' <summary>
        ''' The quantity of sSpno changed by nSl (negative when lines are removed; the ledger is
        ''' already updated). An open promotion listing the item ends when it can no longer be
        ''' taken and no sale line holds it (MakeCxOk); otherwise it changes. With dEvent False
        ''' the promotions are updated without events.
        ''' </summary>
        Public Sub MakeCxSl(ByVal sSpno As String, ByVal nSl As Decimal, ByVal oUseTable As DataTable, ByVal dEvent As Boolean)
            UseTable = oUseTable
            For i As Integer = _Items.Count - 1 To 0 Step -1
                Dim oCx As Critical = _Items(i)
                If Not oCx.SpInCst0(sSpno) AndAlso Not oCx.SpInCst1(sSpno) Then Continue For
                If oCx.GetBs <= 0 AndAlso Not oCx.IsUsed Then
                    _Items.RemoveAt(i)
                    If dEvent Then RaiseEvent _Cst0Deleted(oCx)
                ElseIf dEvent Then
                    RaiseEvent _Cst0Changed(oCx)
                End If
            Next
            If dEvent Then RaiseEvent _MakeCxslAfter()
        End Sub

        Public Sub Clear()
            _Items.Clear()
            RaiseEvent _Cst0Clear()
        End Sub

        ''' <summary>Writes each open promotion, in order, as key Critical_n of section Criticals.</summary>
        Public Sub SaveToFile(ByVal sFile As String)
            For i As Integer = 0 To _Items.Count - 1
                GetS.WIni(sFile, "Criticals", "Critical_" & i, JsonConvert.SerializeObject(_Items(i)))
            Next
        End Sub

        ''' <summary>Appends the promotion SaveToFile wrote under sKey, so Items keeps its order.</summary>
        Public Sub LoadFromFile(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String)
            Dim sText As String = GetS.RIni(sFile, sSection, sKey, "")
            If sText = "" Then Exit Sub
            Dim oCx As Critical = JsonConvert.DeserializeObject(Of Critical)(sText)
            oCx.Parent = Me
            _Items.Add(oCx)
        End Sub

        Private Function NewCritical(ByVal oHead As DataRow, ByVal oRows As IEnumerable(Of DataRow)) As Critical
            Dim oCx As New Critical
            oCx.Parent = Me
            oCx.Cst0.Convert(oHead)
            For Each r As DataRow In oRows
                Dim o As New cst1Info
                o.Convert(r)
                oCx.Cst1.Add(o)
            Next
            Return oCx
        End Function

        ''' <summary>
        ''' Dates (yyyy-MM-dd) and times (HH:mm:ss) compare as text, an empty bound is open; no1 is
        ''' a comma list of stores, where "" or ALL means every store.
        ''' </summary>
        Private Shared Function InForce(ByVal r As DataRow, ByVal sScno As String, ByVal have_vip As Boolean) As Boolean
            Dim sDate As String = Format(Date.Now, "yyyy-MM-dd"), sTime As String = Format(Date.Now, "HH:mm:ss")
            If r("ny1").ToString > sDate Then Return False
            If r("ny2").ToString <> "" AndAlso r("ny2").ToString < sDate Then Return False
            If r("time1").ToString > sTime Then Return False
            If r("time2").ToString <> "" AndAlso r("time2").ToString < sTime Then Return False
            If UCase(r("ifvip").ToString) = "Y" AndAlso Not have_vip Then Return False
            Dim sNo1 As String = r("no1").ToString.Trim
            If sNo1 = "" OrElse UCase(sNo1) = "ALL" Then Return True
            Return sNo1.Split(","c).Any(Function(s) s.Trim = sScno)
        End Function
    End Class

End Namespace
