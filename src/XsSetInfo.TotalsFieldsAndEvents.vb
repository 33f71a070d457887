Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Reflection
Imports MicrocodeShared.MicrocodeStrIoClass
Imports bralaLorTableInfo
Imports ProcInfoClass
#Region "部分一"
Partial Public Class XsSetInfo
    Implements IDisposable

    ''' <summary>
    ''' Picks one of the stored totals by mode. These fields are only as fresh as the last JsXsHj,
    ''' JsSkje or ReJsXjzk call, and EndChange is the usual trigger. XS adds _Xjzk to _XsHj, and ZQ
    ''' subtracts that same sum from _SkJe. For example, with _XsHj 95.50, _Xjzk 0.50 and _SkJe
    ''' 100.00, XS gives 96.00 and ZQ gives 4.00. A value outside the enum matches no branch and
    ''' returns the Decimal default, 0.
    ''' </summary>
    Public Function Hjje(ByVal oMode As XsSetInfo.HjMode) As Decimal
        '0 小票合计,1 小票折扣合计,2 小票实得额
        If oMode = XsSetInfo.HjMode.XS Then
            Return _XsHj + _Xjzk
        ElseIf oMode = XsSetInfo.HjMode.ZK Then
            Return _XsZkHj
        ElseIf oMode = XsSetInfo.HjMode.SK Then
            Return _SkJe
        ElseIf oMode = XsSetInfo.HjMode.ZQ Then
            Return _SkJe - (_XsHj + _Xjzk)
        ElseIf oMode = XsSetInfo.HjMode.OLDXSHJ Then
            Return _OldXsHj
        ElseIf oMode = XsSetInfo.HjMode.XJZK Then
            Return _Xjzk
        ElseIf oMode = XsSetInfo.HjMode.NoZkXs Then
            Return _NoZkXs
        End If
    End Function

    ''' <summary>
    ''' Members number 0 to 6 in declaration order. The first three line up with the numbered codes
    ''' in the comment inside Hjje.
    ''' </summary>
    Public Enum HjMode
        XS
        ZK
        SK
        ZQ
        OLDXSHJ
        XJZK
        NoZkXs
    End Enum

#Region "编辑所使用的数据表"
    <Xml.Serialization.XmlIgnore()> Public Property UseTable() As DataTable
        Get
            Return _UseTable
        End Get
        Set(ByVal value As DataTable)
            _UseTable = value
        End Set

    End Property
#End Region

    ''' <summary>
    ''' The setter raises XsModeChanged on every assignment, even when the value is unchanged. It
    ''' also passes the current JzMode parameter so handlers get both values in one call.
    ''' </summary>
    Public Property XsMode() As XsSetInfo.UiMode
        Get
            Return _XsMode
        End Get
        Set(ByVal value As XsSetInfo.UiMode)
            _XsMode = value
            RaiseEvent XsModeChanged(value, XsUse.Para.JzMode.Value)
        End Set
    End Property

    ''' <summary>
    ''' Like XsMode, every assignment raises RightModeChanged, whether or not the value changed.
    ''' </summary>
    Public Property RightMode() As XsSetInfo._RightMode
        Get
            Return _mRightMode
        End Get
        Set(ByVal value As XsSetInfo._RightMode)
            _mRightMode = value
            RaiseEvent RightModeChanged(value)
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> Public Property SonProcItem() As ProcItem
        Get
            Return _SonKey
        End Get
        Set(ByVal value As ProcItem)
            _SonKey = value
        End Set
    End Property

#Region "收款单"
    Public DisableFK As Boolean
#End Region

#Region "对AppClass的变量定义"
    Public p_log_Bz As String = "自助付款"
    Public oId As String = ""
#End Region

    '销售单头的附加信息

#Region "供打印用附加属性"
    <Xml.Serialization.XmlIgnore()> Public meVer As AppVer = AppVer.Chain
    ''' <summary>
    ''' XmlIgnore on these print helpers keeps them out of SaveXML output.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public PrintAidList As PrintList = Nothing
#End Region

    ''' <summary>
    ''' Shared by Debugstart and DebugEnd, which must be called as a pair. Debugstart resets the
    ''' stopwatch, so earlier timings never accumulate.
    ''' </summary>
    Public DebugTTT As Stopwatch = New Stopwatch
    Public Sub Debugstart()
        DebugTTT.Reset()
        DebugTTT.Start()
    End Sub

    ''' <summary>
    ''' Writes the elapsed milliseconds followed by sShow into XsUse.DebugText. A message box
    ''' appears only when nShow is not -1 and the elapsed time reaches it. For example, 250 ms with
    ''' nShow 200 shows "250" plus sShow, while the default nShow of -1 never shows one.
    ''' </summary>
    Public Sub DebugEnd(Optional ByVal sShow As String = "", Optional ByVal nShow As Integer = -1)
        Dim mNowTime As Long = DebugTTT.ElapsedMilliseconds
        XsUse.DebugText = CStr(mNowTime) + sShow
        DebugTTT.Stop()
        If nShow <> -1 Then
            If mNowTime >= nShow Then
                MsgBox(XsUse.DebugText)
            End If
        End If
    End Sub

    Public P_spnoLen As Integer = 8

    '定义农行收付款所用的变量
    Public _JzError As String = ""
#Region "定义经过农行返回的各种流水帐"
#End Region
#Region "定义支付宝所接受的变量"
#End Region
#Region "微信支付所接收的变量"

#End Region


    Public Function GetFkCount() As Integer
        Return _XsFkItems.Count
    End Function
    ''' <summary>
    ''' Linear search using Equals. It returns 0 for a Nothing argument, for no match and for a
    ''' match at the first position, so 0 alone does not show which case happened.
    ''' </summary>
    Public Function GetFkindex(ByVal oInfo As XsfkItemInfo) As Integer
        If oInfo Is Nothing Then Return 0

        Dim i As Integer
        i = 0
        For Each nowInfo As XsfkItemInfo In _XsFkItems
            If nowInfo.Equals(oInfo) Then
                Return i
            Else
                i = i + 1
            End If
        Next
        Return 0
    End Function

    '定义锁定小票的过程
    Public sMode As String = "SALE"
#Region "事件"
    ''' <summary>
    ''' This method and the ones that follow in this region do nothing but re-raise their matching
    ''' event, except EndChange and CxClear. The Cx ones are wired to the promotion engine in
    ''' NewAddCxEvents, which lets its notifications reach this class's subscribers.
    ''' </summary>
    Public Sub XjZkBeginDeleteed(ByVal oDeleteXj As XjZkItemInfo, ByVal sMode As String)
        RaiseEvent EXjZkBeginDeleteed(oDeleteXj, sMode)
    End Sub

    Public Sub XjZkEndDeleteed(ByVal oDeleteXj As XjZkItemInfo, ByVal sMode As String)
        RaiseEvent EXjZkEndDeleteed(oDeleteXj, sMode)
    End Sub

    Public Sub AllStateBeginDelete(ByVal sMode As String)
        RaiseEvent EAllStateBeginDelete(sMode)
    End Sub

    Public Sub AllStateEndDelete(ByVal sMode As String)
        RaiseEvent EAllStateEndDelete(sMode)
    End Sub

    Public Sub AllStateBeginChange(ByVal sMode As String)
        RaiseEvent EAllStateBeginChange(sMode)
    End Sub

    Public Sub AllStateEndChange(ByVal sMode As String)
        RaiseEvent EAllStateEndChange(sMode)
    End Sub

    Public Sub BeginChange(ByVal sMode As String)
        RaiseEvent EBeginChange(sMode)
    End Sub

    ''' <summary>
    ''' Order matters here. Totals are recalculated first, then SetXjzkValue runs, then the display
    ''' timer may start, and only then is EEndChange raised. Subscribers reading Hjje in their
    ''' handler therefore see the new totals.
    ''' </summary>
    Public Sub EndChange(ByVal sMode As String)
        JsXsHj()
        SetXjzkValue()
        If XsUse.isTrue(XsUse.Para.Ifshow.Value) Then Dtimer.Start()
        RaiseEvent EEndChange(sMode)
    End Sub

    ''' <summary>
    ''' Stopping the timer first makes it fire once per Start. System.Timers.Timer raises Elapsed on
    ''' a thread-pool thread unless a SynchronizingObject is set. The Ifshow flag is checked again
    ''' because it may have changed since EndChange started the timer.
    ''' </summary>
    Protected Sub Dtimer_Elapsed(ByVal sender As Object, ByVal e As EventArgs)
        Dtimer.Stop()
        If XsUse.isTrue(XsUse.Para.Ifshow.Value) Then EscDisPlay.PrintData.PrintData(Esc_Print._RowAttach.Hj)
    End Sub

    Public Sub XsFkBeginChange(ByVal sMode As String)
        RaiseEvent FBeginChange(sMode)
    End Sub

    Public Sub XsFkEndChange(ByVal sMode As String)
        RaiseEvent FEndChange(sMode)
    End Sub

    Public Sub XjZkBeginChange()
        RaiseEvent EXjZkBeginChange()
    End Sub

    Public Sub XjZkEndChange(ByVal oMode As String, ByVal oChangeXj As XjZkItemInfo)
        RaiseEvent EXjZkEndChange(oMode, oChangeXj)
    End Sub

    ''' <summary>
    ''' Forwards the promotion engine's progress arguments unchanged. iNow and iAll are passed
    ''' through, along with whether the database is already open.
    ''' </summary>
    Public Sub CxAdd(ByVal oCx As CxCritical.Critical, ByVal iNow As Integer, ByVal iAll As Integer, ByVal dbIsOpened As Boolean)
        RaiseEvent ECxAdded(oCx, iNow, iAll, dbIsOpened)
    End Sub

    Public Sub CxShowEnd()
        RaiseEvent ECxShowEnd()
    End Sub

    Public Sub CxDeleted(ByVal oCx As CxCritical.Critical)
        RaiseEvent ECxDeleted(oCx)
    End Sub

    Public Sub CxChanged(ByVal oCx As CxCritical.Critical)
        RaiseEvent ECxChanged(oCx)
    End Sub

    Public Sub CxHaved(ByVal oCx As CxCritical.Critical)
        RaiseEvent ECxHaved(oCx)
    End Sub

    Public Sub CxClear()
    End Sub

    Public Sub CxMakeCxslAfter()
        RaiseEvent ECxMakeCxslAfter()
    End Sub

    Public Sub CxStart()
        RaiseEvent ECxStart()
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds every total from scratch by zeroing the fields and then summing the sale lines,
    ''' payments and cash discounts. _NoZkXs sums xsje minus zkje per line. Rounding is to two
    ''' places, away from zero, so 10.005 becomes 10.01 rather than the banker's 10.00. _XsZkHj is
    ''' summed but not rounded.
    ''' </summary>
    Public Sub JsXsHj()
        _XsHj = 0
        _XsZkHj = 0
        _SkJe = 0
        _Xjzk = 0
        _NoZkXs = 0
        For Each oXs As XsItemInfo In _XsItems
            _XsHj += oXs.Xs.xsje.value
            _XsZkHj += oXs.Xs.zkje.value
            _NoZkXs += oXs.Xs.xsje.value - oXs.Xs.zkje.value
        Next
        ' Copied before rounding and then rounded the same way, so it equals _XsHj when this
        ' method returns.
        _OldXsHj = _XsHj
        For Each oFk As XsfkItemInfo In _XsFkItems
            _SkJe += oFk.Xsfk.fkje.value
        Next
        For Each oXj As XjZkItemInfo In _XjZkItems
            _Xjzk += oXj.XjZk.zkje.value
        Next
        _XsHj = Math.Round(_XsHj, 2, MidpointRounding.AwayFromZero)
        _OldXsHj = Math.Round(_OldXsHj, 2, MidpointRounding.AwayFromZero)
        _SkJe = Math.Round(_SkJe, 2, MidpointRounding.AwayFromZero)
        _Xjzk = Math.Round(_Xjzk, 2, MidpointRounding.AwayFromZero)
        _NoZkXs = Math.Round(_NoZkXs, 2, MidpointRounding.AwayFromZero)
    End Sub

    ''' <summary>
    ''' Recomputes only the paid total, with the same rounding as JsXsHj, and leaves the sale and
    ''' discount totals untouched.
    ''' </summary>
    Public Sub JsSkje()
        _SkJe = 0
        For Each oFk As XsfkItemInfo In _XsFkItems
            _SkJe += oFk.Xsfk.fkje.value
        Next
        _SkJe = Math.Round(_SkJe, 2, MidpointRounding.AwayFromZero)
    End Sub

    ''' <summary>
    ''' Recomputes only the cash-discount total, rounded the same way as in JsXsHj.
    ''' </summary>
    Public Sub ReJsXjzk()
        _Xjzk = 0
        For Each oXj As XjZkItemInfo In _XjZkItems
            _Xjzk += oXj.XjZk.zkje.value
        Next
        _Xjzk = Math.Round(_Xjzk, 2, MidpointRounding.AwayFromZero)
    End Sub

    ''' <summary>
    ''' Each RemoveHandler comes before its AddHandler so a repeated call never subscribes the same
    ''' handler twice. It also gives _GlobalSale a delegate so it can ask for a sale line's position
    ''' through GetXsIndex.
    ''' </summary>
    Private Sub NewAddCxEvents()
        RemoveHandler _Critical._Cst0Added, AddressOf CxAdd
        AddHandler _Critical._Cst0Added, AddressOf CxAdd
        RemoveHandler _Critical._Cst0ShowEnd, AddressOf CxShowEnd
        AddHandler _Critical._Cst0ShowEnd, AddressOf CxShowEnd
        RemoveHandler _Critical._Cst0Start, AddressOf CxStart
        AddHandler _Critical._Cst0Start, AddressOf CxStart
        RemoveHandler _Critical._Cst0Deleted, AddressOf CxDeleted
        AddHandler _Critical._Cst0Deleted, AddressOf CxDeleted
        RemoveHandler _Critical._Cst0Changed, AddressOf CxChanged
        AddHandler _Critical._Cst0Changed, AddressOf CxChanged
        RemoveHandler _Critical._Cst0Clear, AddressOf CxClear
        AddHandler _Critical._Cst0Clear, AddressOf CxClear
        RemoveHandler _Critical._Cst0HaveD, AddressOf CxHaved
        AddHandler _Critical._Cst0HaveD, AddressOf CxHaved
        RemoveHandler _Critical._MakeCxslAfter, AddressOf CxMakeCxslAfter
        AddHandler _Critical._MakeCxslAfter, AddressOf CxMakeCxslAfter
        RemoveHandler _GlobalSale.E_AddGlobalItem, AddressOf AddGlobalItem
        AddHandler _GlobalSale.E_AddGlobalItem, AddressOf AddGlobalItem
        RemoveHandler _GlobalSale.E_DelGlobalItem, AddressOf DelGlobalItem
        AddHandler _GlobalSale.E_DelGlobalItem, AddressOf DelGlobalItem
        RemoveHandler _GlobalSale.StartCx, AddressOf StartCx
        AddHandler _GlobalSale.StartCx, AddressOf StartCx
        RemoveHandler _GlobalSale.E_BeginChange, AddressOf BeginGlobalChange
        AddHandler _GlobalSale.E_BeginChange, AddressOf BeginGlobalChange
        RemoveHandler _GlobalSale.E_EndChange, AddressOf EndGlobalChange
        AddHandler _GlobalSale.E_EndChange, AddressOf EndGlobalChange
        _GlobalSale.GetXsIndex = New GlobalSaleS.D_GetXsIndex(AddressOf GetXsIndex)
    End Sub

    ''' <summary>
    ''' Returns -1 both for an empty list and, through IndexOf, for a line that is not in XsItems.
    ''' </summary>
    Private Function GetXsIndex(ByVal oXsItem As XsItemInfo) As Integer
        If XsItems.Count > 0 Then
            Return XsItems.IndexOf(oXsItem)
        Else
            Return -1
        End If
    End Function

#Region "经济、准确数据"
    ''' <summary>
    ''' Creates a fresh Guid in oId for every instance and builds all item lists empty. sNo1 is
    ''' passed to the promotion engine. Event wiring happens here, so the Cx and global-sale events
    ''' are live as soon as construction finishes.
    ''' </summary>
    Public Sub New(ByVal sNo1 As String)
        oId = Guid.NewGuid.ToString
        _SaleCardItems = New List(Of XsCardItemInfo)
        _JzCardItems = New List(Of XsCardItemInfo)
        _XsItems = New List(Of XsItemInfo)
        _XsFkItems = New List(Of XsfkItemInfo)
        _XjZkItems = New List(Of XjZkItemInfo)
        _XsCardItems = New List(Of XsCardItemInfo)
        _Critical = New CxCritical.Criticals(sNo1)
        _GlobalSale = New GlobalSaleS
        Dtimer = New Timers.Timer()
        Dtimer.Interval = 0.5
        RemoveHandler Dtimer.Elapsed, AddressOf Dtimer_Elapsed
        AddHandler Dtimer.Elapsed, AddressOf Dtimer_Elapsed
        NewAddCxEvents()

        _UseTable = New DataTable
        _UseTable.TableName = "NOWUSE"

        ' spno is the intended key column, and every ledger method below reads only rr(0) of its
        ' spno Select.
        Dim mPrimaryKey(1) As DataColumn, mColumn As DataColumn
        mColumn = New DataColumn("spno", GetType(String))
        mColumn.DefaultValue = ""
        mPrimaryKey(0) = mColumn
        _UseTable.Columns.Add(mColumn)

        ' oldsl holds the total quantity added through AddUseSl and DelUseSl. canusesl is the part
        ' promotions may still take, and usesl is the part SetCxUseSl has moved out of it. While a
        ' row exists, these three methods keep canusesl equal to oldsl minus usesl.
        mColumn = New DataColumn("oldsl", GetType(Decimal))
        mColumn.DefaultValue = 0.0
        _UseTable.Columns.Add(mColumn)

        mColumn = New DataColumn("canusesl", GetType(Decimal))
        mColumn.DefaultValue = 0.0
        _UseTable.Columns.Add(mColumn)

        mColumn = New DataColumn("usesl", GetType(Decimal))
        mColumn.DefaultValue = 0.0
        _UseTable.Columns.Add(mColumn)

        mColumn = New DataColumn("repeatsl", GetType(Decimal))
        mColumn.DefaultValue = 0.0
        _UseTable.Columns.Add(mColumn)

        _UseTable.PrimaryKey = mPrimaryKey
    End Sub
    ''' <summary>
    ''' Stores both factories. Only oAcc is handed to the promotion engine and the global-sale
    ''' object, never oAccXs.
    ''' </summary>
    Public Sub SetAcc(ByVal oAcc As DbFactory.DbFactory, ByVal oAccXs As DbFactory.DbFactory)
        Acc = Nothing
        Acc = oAcc
        AccXs = Nothing
        AccXs = oAccXs
        _Critical.SetDataTable(oAcc)
        _GlobalSale.SetDataTable(oAcc)
    End Sub

    '检查表是否存在
    Private Function CheckTableHave(ByVal sTableName As String) As Boolean
        ' The table name is compared case-insensitively through UCase, so "nowuse" matches
        ' "NOWUSE".
        For Each oTab As DataTable In OffSet.Tables
            If UCase(oTab.TableName) = UCase(sTableName) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Clears the sale lines, payments, cash discounts, card lists, promotions and ledger rows.
    ''' _XsCardItems is not cleared. No events are raised and the stored totals keep their old
    ''' values until JsXsHj runs.
    ''' </summary>
    Public Sub ReSet()
        SaleCardItems.Clear()
        JzCardItems.Clear()
        XsItems.Clear()
        XsFkItems.Clear()
        XjZkItems.Clear()
        Critical.Clear()
        _UseTable.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Only the exact, case-sensitive key "XSMODE" is recognised. Any other key returns Nothing.
    ''' </summary>
    Public Function GetValues(ByVal sBz As String) As Object
        Select Case sBz
            Case "XSMODE"
                Return XsMode
            Case Else
                Return Nothing
        End Select
    End Function
#End Region


    ''' <summary>
    ''' A product with no ledger row counts as 0 usable, not as an error.
    ''' </summary>
    Function GetAllCanuseSl(ByVal sSpno As String) As Decimal
        Dim rr() As DataRow = Nothing
        rr = _UseTable.Select("spno=" + sSpno.CsV)

        If rr.Length > 0 Then
            Return CDec(rr(0)("canusesl"))
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' A product with no row is ignored, so repeatsl is only tracked for products already entered
    ''' through AddUseSl. AcceptChanges commits the edit, which leaves every row Unchanged.
    ''' </summary>
    Public Sub AddRepeatsl(ByVal sSpno As String, ByVal nSl As Decimal)
        Dim rr() As DataRow = Nothing
        rr = _UseTable.Select("spno=" + sSpno.CsV)
        If rr.Length > 0 Then
            rr(0)("repeatsl") += nSl
        End If
        _UseTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Mirrors AddRepeatsl. It is likewise a no-op for unknown products and can take repeatsl below
    ''' zero.
    ''' </summary>
    Public Sub DelRepeatSl(ByVal sSpno As String, ByVal nSl As Decimal)
        Dim rr() As DataRow = Nothing
        rr = _UseTable.Select("spno=" + sSpno.CsV)
        If rr.Length > 0 Then
            rr(0)("repeatsl") -= nSl
        End If
        _UseTable.AcceptChanges()

    End Sub
    ''' <summary>
    ''' A new row starts with oldsl and canusesl both at nsl, while usesl and repeatsl take their
    ''' default of 0. Adding 2 and then 3 for one product gives oldsl 5 and canusesl 5.
    ''' </summary>
    Public Sub AddUseSl(ByVal sSpno As String, ByVal nsl As Decimal)
        Dim rr() As DataRow = Nothing
        rr = _UseTable.Select("spno=" + sSpno.CsV)
        If rr.Length <= 0 Then
            Dim aRow As DataRow = _UseTable.NewRow
            aRow("spno") = sSpno
            aRow("oldsl") = nsl
            aRow("canusesl") = nsl
            _UseTable.Rows.Add(aRow)
        Else
            rr(0)("oldsl") += nsl
            rr(0)("canusesl") += nsl
        End If
        _UseTable.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Subtracts from oldsl and canusesl, and removes the row once oldsl is exactly 0. For example,
    ''' oldsl 5 minus 2 keeps the row at 3, and a further 3 removes it. For an unknown product, it
    ''' creates a row at the negative quantity and then selects again so that rr(0) points at that
    ''' new row.
    ''' </summary>
    Public Sub DelUseSl(ByVal sSpno As String, ByVal nDeleteSl As Decimal)
        Dim rr() As DataRow = Nothing
        rr = _UseTable.Select("spno=" + sSpno.CsV)
        If rr.Length <= 0 Then
            AddUseSl(sSpno, 0 - nDeleteSl)
            rr = _UseTable.Select("spno=" + sSpno.CsV)
        Else
            rr(0)("oldsl") -= nDeleteSl
            rr(0)("canusesl") -= nDeleteSl
        End If
        If rr(0)("oldsl") = 0 Then _UseTable.Rows.Remove(rr(0))
        _UseTable.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Moves quantity from canusesl to usesl. For example, canusesl 5 and usesl 0 with nUseSl 2
    ''' become 3 and 2. For an unknown product, it creates a row with oldsl and canusesl both at
    ''' -nUseSl and usesl left at 0.
    ''' </summary>
    Public Sub SetCxUseSl(ByVal sSpno As String, ByVal nUseSl As Decimal)
        Dim rr() As DataRow = Nothing
        rr = _UseTable.Select("spno=" + sSpno.CsV)
        If rr.Length <= 0 Then
            AddUseSl(sSpno, 0 - nUseSl)
        Else
            rr(0)("canusesl") -= nUseSl
            rr(0)("usesl") += nUseSl
        End If
        _UseTable.AcceptChanges()
    End Sub
#Region "正式saveXML_恢复和保存自定义类_Serializa可以"
    '序列化成硬盘文件
    Public Sub SaveXML()
        ' Serialises the whole object with XmlSerializer under the default namespace "MyObj",
        ' mapped to an empty prefix, so XmlIgnore members are skipped. Any exception is logged
        ' through WriteError and shown in a message box, and the Finally block closes the writer
        ' on both paths.
        Dim ns As New XmlSerializerNamespaces
        Dim xmlset As New XmlWriterSettings
        Dim sw As New IO.StreamWriter("c:\teste.xml")
        Try
            Dim oser As New XmlSerializer(GetType(XsSetInfo), "MyObj")
            ns.Add("", "MyObj")
            oser.Serialize(sw, Me, ns)
            sw.Close()
            sw.Dispose()
        Catch ex As Exception
            WriteError(ex)
            MsgBox(ex.Message)
        Finally
            If sw IsNot Nothing Then
                sw.Close()
                sw.Dispose()
            End If

        End Try

    End Sub
#End Region

#Region "测不可用SaveSerialize_保存自定义类"
    '序列化成硬盘文件
    Public Sub Save()
        ' Walks every public property by reflection and turns each value into a string with
        ' SerializeFontObject. It stores each as a SaveP name/value pair in a SaveTop, which is
        ' then written with XmlSerializer under the "MyObj1" namespace.
        Dim curSaveTop As New SaveTop
        Dim nowAttribute As PropertyInfo
        Dim tt As New SerializeAnyFreakingObject(Of Object)
        Dim i As Integer = 0
        For Each nowAttribute In Me.GetType.GetProperties
            Dim nowItem As New SaveP
            nowItem.value = tt.SerializeFontObject(nowAttribute.GetValue(Me, Nothing))
            nowItem.name = nowAttribute.Name

            curSaveTop.add(nowItem)
        Next

        '定义自定义命名空间   
        Dim xn As New XmlSerializerNamespaces()
        Dim xs As New XmlWriterSettings()

        xn.Add("", "MyObj1")
        Dim xmlser As New XmlSerializer(curSaveTop.GetType(), "MyObj1")
        '此种方法很灵活，我们可以将序列化流写到流中，文件中，或者内存中。   
        Dim sw As New StreamWriter("c:\teste.xml")
        xmlser.Serialize(sw, curSaveTop, xn)
        sw.Close()
    End Sub
#End Region

#Region "不可用Load_读Serialize保存的自定义类"
    '定义有数组和变量的自定义类
    Public Sub Load()
        ' Reverses Save by reading the SaveTop back and deserialising each non-empty value. It
        ' then assigns that value to the property of the same name, but only if the property is
        ' writable. Exceptions are logged through WriteError and shown in a message box.
        Dim curSaveTop As New SaveTop
        Dim fs As FileStream = Nothing

        Dim xmlser As New XmlSerializer(curSaveTop.GetType(), "MyObj1")
        Dim tt3 As New SerializeAnyFreakingObject(Of Object)
        Try
            fs = New FileStream("c:\teste.xml", FileMode.Open)
            curSaveTop = CType(xmlser.Deserialize(fs), SaveTop)
            fs.Close()
            fs.Dispose()
            '开始赋值数据回自身
            Dim mList As Object
            Dim nowAttribute As PropertyInfo
            Dim nv As Object
            For Each mList In curSaveTop.oItems
                Dim nowItem As SaveP
                nowItem = CType(mList, SaveP)
                If nowItem.value <> "" And nowItem.value IsNot Nothing Then
                    mList = tt3.DeserializeFontObject(nowItem.value)
                    nv = mList
                    nowAttribute = Me.GetType.GetProperty(nowItem.name)
                    If nowAttribute.CanWrite Then
                        nowAttribute.SetValue(Me, nv, Nothing)
                    End If
                End If
            Next
        Catch ex As Exception
            WriteError(ex)
            MsgBox(ex.Message)
        Finally
            tt3 = Nothing
            If fs IsNot Nothing Then
                fs.Dispose()
            End If
        End Try
    End Sub
#End Region

#Region "自定义检查是否创建过了dispose"
    ''' <summary>
    ''' Set to True by Dispose(Boolean) on every call, whether or not disposing is True.
    ''' </summary>
    Public disposedValue As Boolean = False        ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码置于上面的 Dispose(disposing) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub
#End Region


#End Region

    ''' <summary>
    ''' If NoXsFk is true, no payment is removed, and in JzMode JZMore(False) is called instead.
    ''' Otherwise NowXsfk is removed, with XsFkItemDeleted raised between the begin and end change
    ''' events. Neither path recalculates _SkJe here.
    ''' </summary>
    Public Sub DeleteXsfk(ByVal sMode As String)
        If NoXsFk() Then
            If XsMode = XsSetInfo.UiMode.JzMode Then JZMore(False)
        Else
            XsFkBeginChange(sMode)
            XsFkItems.Remove(NowXsfk)
            RaiseEvent XsFkItemDeleted(sMode)
            XsFkEndChange(sMode)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same begin and end bracket as DeleteXsfk, with EDeleteAllXsFk raised after the list
    ''' is emptied. _SkJe keeps its old value until JsSkje or JsXsHj runs.
    ''' </summary>
    Public Sub DeleteAllXsfk(ByVal sMode As String)
        XsFkBeginChange(sMode)
        XsFkItems.Clear()
        RaiseEvent EDeleteAllXsFk(sMode)
        XsFkEndChange(sMode)
    End Sub
End Class
#End Region
