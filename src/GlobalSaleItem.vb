Imports seaPosTableInfo

''' <summary>
''' Holds one whole-order promotion: a header record (CstA0), its condition and reward rows (CstA1),
''' and the sale lines attached through AddXs and RemoveXs. makeGlobalTj recomputes Value, TjXsJe
''' and IsCx from those lines against the header's threshold. GetCstA1SpSelect then turns one reward
''' row into display text and a CanSelectInfo. GetSpMc only works after SetSpTab has supplied the
''' database factory. GetMeIndex and SaveToFile need Parent set, because they look up positions in
''' the parent collection.
''' </summary>
Public Class GlobalSaleItem
    Private _CstA0 As csta0Info
    Private _CstA1 As List(Of csta1Info)
    ''' <summary>
    ''' Running total from makeGlobalTj, either amount or quantity depending on tjtype, which is
    ''' compared with CstA0.je.
    ''' </summary>
    Private _Value As Decimal = 0
    ''' <summary>
    ''' Copy of the header threshold je. makeGlobalTj refreshes it except in quantity+price mode.
    ''' </summary>
    Private _OldValue As Decimal = 0
    Private _IsCx As Boolean = False
    Private Acc As DbFactory.DbFactory
    Public Parent As GlobalSaleS = Nothing
    Private _oXsList As List(Of XsItemInfo)
    Public Property oXsList() As List(Of XsItemInfo)
        Get
            Return _oXsList
        End Get
        Set(ByVal value As List(Of XsItemInfo))
            _oXsList = value
        End Set
    End Property

    Public Property OldValue() As Decimal
        Get
            Return _OldValue
        End Get
        Set(ByVal value As Decimal)
            _OldValue = value
        End Set
    End Property

    Public Property IsCx() As Boolean
        Get
            Return _IsCx
        End Get
        Set(ByVal value As Boolean)
            _IsCx = value
        End Set
    End Property
    ''' <summary>
    ''' Sum of xsje over the lines that were counted, whatever tjtype is.
    ''' </summary>
    Private _tjXsje As Decimal = 0
    Public Property Value() As Decimal
        Get
            Return _Value
        End Get
        Set(ByVal value As Decimal)
            _Value = value
        End Set
    End Property
    Public Property TjXsJe() As Decimal
        Get
            Return _tjXsje
        End Get
        Set(ByVal value As Decimal)
            _tjXsje = value
        End Set
    End Property

    Public Property CstA0() As csta0Info
        Get
            Return _CstA0
        End Get
        Set(ByVal value As csta0Info)
            _CstA0 = value
        End Set
    End Property

    Public Property CstA1() As List(Of csta1Info)
        Get
            Return _CstA1
        End Get
        Set(ByVal value As List(Of csta1Info))
            _CstA1 = value
        End Set
    End Property

    ''' <summary>The promotion's id, CstA0.id, which CanSelectInfo.GlobalId holds.</summary>
    Public Function id() As String
        Return _CstA0.id.value
    End Function
    Public Sub New()
        _CstA0 = New csta0Info()
        _CstA1 = New List(Of csta1Info)
        oXsList = New List(Of XsItemInfo)()
    End Sub
    Public Function GetRowsCsta1() As Integer
        ' Exclusion and inclusion rows are scope rules rather than rewards, so they are left out.
        ' Both sides are uppercased, so letter case in typename does not matter.
        Return (From oCsta1 In CstA1 Where UCase(oCsta1.typename.value) <> "例外:LW" And UCase(oCsta1.typename.value) <> "包含:BH").Count
    End Function
    Public Function GetSumCst1SelectNum() As Integer
        Return (From oCsta1 In CstA1 Where UCase(oCsta1.typename.value) <> "例外:LW" And UCase(oCsta1.typename.value) <> "包含:BH").Sum(Function(oCsta1) CInt(oCsta1.selectnum.value))
    End Function
    Public Function GetCountCst1Spno() As Integer
        Dim nSum As Integer = 0
        For Each oCsta1 As csta1Info In (From oC In CstA1 Where UCase(oC.typename.value) <> "例外:LW" And UCase(oC.typename.value) <> "包含:BH")
            ' spz holds comma-separated item codes, so "A,B,C" adds 3 to the total.
            nSum += oCsta1.spz.value.ToString.Split(",").Length
        Next
        Return nSum
    End Function
    Public Function GetMeIndex() As Integer
        ' Throws if Parent has not been set.
        Return Parent.Items.IndexOf(Me)
    End Function
    Public Sub SetSpTab(ByVal oAcc As DbFactory.DbFactory)
        Acc = Nothing
        Acc = oAcc
    End Sub
    Public Sub AddXs(ByVal oAddXs As XsItemInfo)
        ' Lines are matched with Equals, so a line that is already listed is not added a second
        ' time.
        Dim oa = From oxs In Me.oXsList Where oxs.Equals(oAddXs)
        If oa.Count > 0 Then
        Else
            Me.oXsList.Add(oAddXs)
        End If
    End Sub
    Public Sub RemoveXs(ByVal oDelXs As XsItemInfo)
        Dim oa = From oxs In Me.oXsList Where oxs.Equals(oDelXs)
        If oa.Count > 0 Then
            Dim oDel As XsItemInfo
            ' Removes every entry equal to the argument, starting from the last match.
            For ii = oa.Count - 1 To 0 Step -1
                oDel = oa(ii)
                Me.oXsList.Remove(oDel)
            Next
        End If
    End Sub
    ''' <summary>
    ''' sJzMode is the payment-method code used when the promotion is conditioned on payment method.
    ''' </summary>
    Public Sub makeGlobalTj(ByVal sJzMode As String)
        Dim bTf As Boolean = True
        ' Totals and IsCx are reset before the early exit. A failed payment condition therefore
        ' leaves the promotion inactive with zero totals.
        Me.Value = 0
        Me.TjXsJe = 0
        Me.IsCx = False
        If UCase(Me.CstA0.cxmode.value) = "支付方式" Then
            ' spz holds bracketed payment codes. For example, sJzMode "xj" matches "[XJ]" because
            ' both sides are uppercased.
            If UCase(Me.CstA0.spz.value.ToString).Contains("[" & UCase(sJzMode) & "]") = True Then
            Else
                bTf = False
                Exit Sub
            End If
        Else
        End If
        If UCase(Me.CstA0.tjtype.value) <> "数量+单价" Then
            Me.OldValue = Me.CstA0.je.value
        End If

        For Each oXs As XsItemInfo In Me.oXsList
            bTf = True
            oXs.IsCanGlobalSale = True
            ' With tabletype "N", any line carrying M_State entries is excluded and flagged
            ' IsCanGlobalSale False.
            If Me.CstA0.tabletype.value = "N" Then
                If oXs.State.M_State.Count > 0 Then
                    bTf = False
                    oXs.IsCanGlobalSale = False
                End If
            End If
            ' Unless repeat is "Y", lines already marked isCanCx False are skipped. Their
            ' IsCanGlobalSale stays True.
            If UCase(Me.CstA0.repeat.value) <> "Y" Then
                If oXs.isCanCx = False Then
                    Continue For
                End If
            End If
            If bTf = True Then
                '可以参与到统计整体的参加促销的项目
                Me.TjXsJe += oXs.Xs.xsje.value
                ' An unrecognised tjtype adds nothing to Value, although TjXsJe has still grown,
                ' so IsCx can only come from a zero or negative threshold.
                Select Case UCase(Me.CstA0.tjtype.value)
                    Case "金额"
                        Me.Value += oXs.Xs.xsje.value
                    Case "数量"
                        Me.Value += oXs.Xs.xssl.value
                    Case "数量+单价"
                        ' Only lines priced at or above dj count. With dj 10, a line at 12 with
                        ' quantity 3 adds 3, while a line at 8 adds nothing.
                        If oXs.Xs.xsdj.value >= Me.CstA0.dj.value Then
                            Me.Value += oXs.Xs.xssl.value
                        End If
                End Select
            End If
        Next
        ' Reaching the threshold exactly qualifies: je 100 and Value 100 sets IsCx.
        If Me.Value >= Me.CstA0.je.value Then
            Me.IsCx = True
        Else
            Me.IsCx = False
        End If
    End Sub
    ''' <summary>
    ''' The description is returned through sGetReturn and the structured result as CanSelectInfo.
    ''' sString is only used for gift rows.
    ''' </summary>
    Public Function GetCstA1SpSelect(ByRef sGetReturn As String, ByVal sString As String, ByVal oCstA1 As csta1Info) As CanSelectInfo
        Dim sSpno As String = ""
        Dim nCxSl As Decimal = Decimal.Zero
        Dim oDr As DataRow = Nothing
        Dim sSpmc As String = ""
        Dim nYuanJ As Decimal = Decimal.Zero
        Dim sResult As String = ""
        Dim BuJeStr As String = ""
        Dim sType As String = ""
        Dim sSource As String = ""
        ' typename has the form "type:source". Without exactly one colon, the whole value is the
        ' type and the source is empty.
        Dim ss() As String = oCstA1.typename.value.ToString.Split(":")
        If ss.Length = 2 Then
            sType = ss(0)
            sSource = ss(1)
        Else
            sType = oCstA1.typename.value.ToString
            sSource = ""
        End If
        Select Case UCase(sType)

            Case "赠送"
                ' GlobalTools.GetCxPv fills nCxSl and sSpno from sString.
                Call GlobalTools.GetCxPv(sString, nCxSl, sSpno, "*")
                oDr = GetSpMc(sSpno)
                ' Fallback label used when the item code is not found in sc0.
                sSpmc = "无此商品->" & sSpno
                nYuanJ = 0
                If oDr IsNot Nothing Then
                    sSpmc = oDr("mc").ToString
                    nYuanJ = CDec((oDr("lsj").ToString))
                End If
                oDr = Nothing
                ' A nonzero je on a gift row is shown as an extra amount the customer adds.
                If oCstA1.je.value <> 0 Then
                    BuJeStr = " 加[" & Format(Val(oCstA1.je.value), "######0.00") & "]元 "
                End If
                sResult = BuJeStr & " 赠送(" & nCxSl.ToString & ")件 " & _
                          GlobalTools.BcString(sSpmc, 16, " ", "H") & _
                         " " & sSpno & " 原价:" & Format(nYuanJ, "######0.00")
                ' isonce "Y" appends a note that the gift may be chosen repeatedly.
                If UCase(oCstA1.isonce.value) = "Y" Then sResult &= "(可重复选)"
            Case "折扣"
                sResult = "可以享受【" & oCstA1.je.value.ToString & "】折扣"
            Case "金额优惠"
                sResult = "可以优惠【" & oCstA1.je.value.ToString & "】元"
            ' Price-switch types just name the type and source. Any type not listed leaves sResult
            ' empty.
            Case "批发价", "会员价", "配送价", "价格版本", "PFJ", "HYJ", "PSJ", "JGVER", "改变价格"
                sResult = "可以实行【" & sType & "(" & sSource & ")】"
        End Select
        sGetReturn = sResult
        ' Filled for every type, but nCxsl and sSpno carry values only for gift rows.
        Dim oCsaI As New CanSelectInfo
        oCsaI.GlobalType = oCstA1.typename.value
        oCsaI.GlobalId = Me.CstA0.id.value
        oCsaI.nCxsl = nCxSl
        oCsaI.nMoney = oCstA1.je.value
        oCsaI.Tjje = Me.TjXsJe
        oCsaI.useTjje = oCstA1.other1.value
        oCsaI.sSpno = sSpno
        Return oCsaI
    End Function
    Public Function GetSpMc(ByVal sSpno As String) As DataRow
        ' Looks up the item in sc0 by code and returns the first row or Nothing. Acc must have
        ' been set by SetSpTab.
        Dim oTable As DataTable = Acc.GetDataTable("select * from sc0 where spno=" & GlobalTools.CsV(sSpno), "Table")
        If oTable Is Nothing Then Return Nothing
        If oTable.Rows.Count > 0 Then
            Return oTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Writes three INI sections per promotion, all keyed by nIndex: header, rows and line
    ''' positions. TjXsJe is not saved.
    ''' </summary>
    Public Sub SaveToFile(ByVal sFile As String, ByVal sMode As String, ByVal nIndex As Integer)
        Dim sWrite As String = ""
        sWrite = IxdeTro.IxdeTroTools.GetSaveString(Me._CstA0, "*")
        Dim sAppName As String = "GlobalSaleS"
        Dim sKeyName As String = "GlobalSaleS" & nIndex.ToString
        Dim sValueString As String = "", nIndex1 As Integer = 0
        sValueString &= "value=" & Me._Value.ToString & ","
        sValueString &= "oldvalue=" & Me._OldValue.ToString & ","
        ' Stored as one comma-joined "name=value" string under the _Property section.
        sValueString &= "IsCx=" & Me._IsCx.ToString
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sAppName & "_Property", sKeyName & "_CstA0", sValueString)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sAppName, sKeyName & "_CstA0", sWrite)
        nIndex1 = 0
        For Each oCsta1 As csta1Info In Me._CstA1
            sWrite = IxdeTro.IxdeTroTools.GetSaveString(oCsta1, "*")
            ' Each row gets its own key, suffixed with its position in CstA1.
            MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sKeyName & "_CstA0_CstA1", sKeyName & "_CstA1_" & nIndex1.ToString, sWrite)
            nIndex1 = nIndex1 + 1
        Next
        nIndex1 = 0
        Dim nXsIndex As Integer = -1
        For Each oXs As XsItemInfo In Me.oXsList
            ' Lines are saved as their index within Parent, not by content, so the file only has
            ' meaning alongside the parent's line list.
            nXsIndex = Me.Parent.GetXsIndex(oXs)
            MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, sKeyName & "_CstA0_XsPoint", sKeyName & "_XsPoint_" & nIndex1.ToString, nXsIndex.ToString)
            nIndex1 = nIndex1 + 1
        Next
    End Sub
End Class
