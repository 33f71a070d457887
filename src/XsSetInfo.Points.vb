Imports MicrocodeShared
Imports seaPosTableInfo
Imports DbFactory
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports smartOneLight.Tools
Imports Seapos_WEB_Api_Class
Imports ProcInfoClass
Imports smartOneLight

Partial Public Class XsSetInfo



    ''' <summary>
    ''' Returns True when at least one active point rule covers the item. Each matching rule either
    ''' adds a new row to dTab_Jf or adds nXsje to the xsje of the existing row with the same id and
    ''' jf_type. For example, items of 12.5 and 7.5 matching rule id A of type SPNO leave one row
    ''' with xsje 20.
    ''' </summary>
    Private Function Calc_Jf(ByVal oSpInfo As sc0Info, ByVal nXsje As Decimal, ByVal sJzfs As String) As Boolean
        W_Log("")
        W_Log("开始检测商品【积分】->" + Me.get_Sp_Show_String(oSpInfo))
        If _SaleCardItems(0).Vip_Jf_Use Is Nothing Then Return False
        ' An empty rule table uses Exit Function, which returns the Boolean default of False.
        If _SaleCardItems(0).Vip_Jf_Use.Rows.Count <= 0 Then Exit Function
        ' Time and date are fixed-width strings, so the string comparisons in the filter follow
        ' clock order; for example "09:30:00" lies inclusively between "08:00:00" and "21:00:00".
        ' A window whose time1 is later than time2 can never match.
        Dim now_time As String = Format(Date.Now, "HH:mm:ss")
        Dim now_Ny As String = Format(Date.Now, "yyyy-MM-dd")
        ' Schema-only copy, used just to count the rules that matched this item.
        Dim dTab_Temp As DataTable = _SaleCardItems(0).Vip_Jf_Use.Clone
        Dim sWhere As String = ""
        sWhere = "'{ny}'>=ny1 and '{ny}'<=ny2 and '{time}'>=time1 and '{time}'<=time2 and stop='run'"
        sWhere = Replace(sWhere, "{ny}", now_Ny)
        sWhere = Replace(sWhere, "{time}", now_time)
        Dim drr() As DataRow = _SaleCardItems(0).Vip_Jf_Use.Select(sWhere)
        If drr.Length <= 0 Then Return False
        For Each drow As DataRow In drr
            If Me.is_in_Use(drow, oSpInfo, sJzfs) Then
                dTab_Temp.ImportRow(drow)
                ' Looks for a row already created for this rule id and jf_type by an earlier item.
                Dim dRowF As DataRow = check_Jf_Type_Have(drow)
                If dRowF Is Nothing Then
                    dRowF = dTab_Jf.NewRow
                    dRowF("id") = drow("id").ToString
                    dRowF("jf_type") = drow("jf_type").ToString
                    ' Val reads the leading number of the text and yields 0 for text that is not
                    ' numeric.
                    dRowF("jfje") = Val(drow("jfje").ToString)
                    dRowF("jfds") = Val(drow("jfds").ToString)
                    dRowF("xsje") = nXsje
                    ' The multiplier is taken once, when the row is created; later items for the
                    ' same rule only add to xsje.
                    dRowF("jffb") = get_JF_FB(drow)
                    dTab_Jf.Rows.Add(dRowF)
                Else
                    dRowF("xsje") = Val(dRowF("xsje").ToString) + nXsje
                End If
            End If
        Next
        dTab_Jf.AcceptChanges()
        If dTab_Temp.Rows.Count > 0 Then Return True
        Return False
    End Function

    Private Function check_Jf_Type_Have(ByVal dRow As DataRow) As DataRow
        Dim sWhere As String = ""
        sWhere = "id='{id}' and jf_type='{jf_type}'"
        sWhere = Replace(sWhere, "{id}", dRow("id").ToString)
        sWhere = Replace(sWhere, "{jf_type}", dRow("jf_type").ToString)
        Dim drr() As DataRow = dTab_Jf.Select(sWhere)
        If drr.Length > 0 Then Return drr(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Same active-window filter as Calc_Jf, applied to the exclusion rules in Vip_Jf_Lw. It
    ''' returns True if any of them covers the item. No payment-method string is passed, so ZF or
    ''' USER rules cannot match here.
    ''' </summary>
    Private Function check_have_Lw(ByVal oSpInfo As sc0Info) As Boolean
        W_Log("")
        W_Log("开始检测商品【例外】->" + Me.get_Sp_Show_String(oSpInfo))
        If _SaleCardItems(0).Vip_Jf_Lw Is Nothing Then Return False
        If _SaleCardItems(0).Vip_Jf_Lw.Rows.Count <= 0 Then Exit Function
        Dim now_time As String = Format(Date.Now, "HH:mm:ss")
        Dim now_Ny As String = Format(Date.Now, "yyyy-MM-dd")
        Dim dTab_Temp As DataTable = _SaleCardItems(0).Vip_Jf_Lw.Clone
        Dim sWhere As String = ""
        sWhere = "'{ny}'>=ny1 and '{ny}'<=ny2 and '{time}'>=time1 and '{time}'<=time2 and stop='run'"
        sWhere = Replace(sWhere, "{ny}", now_Ny)
        sWhere = Replace(sWhere, "{time}", now_time)
        Dim drr() As DataRow = _SaleCardItems(0).Vip_Jf_Lw.Select(sWhere)
        If drr.Length <= 0 Then Return False
        For Each drow As DataRow In drr
            If Me.is_in_lw(drow, oSpInfo) Then dTab_Temp.ImportRow(drow)
        Next
        If dTab_Temp.Rows.Count > 0 Then Return True
        Return False
    End Function
    Private Function check_have_Jf_Use(ByVal sSc As String, ByVal sSpno As String) As Boolean
        If _SaleCardItems(0).Vip_Jf_Use Is Nothing Then Return False
        If _SaleCardItems(0).Vip_Jf_Use.Rows.Count <= 0 Then Return False

    End Function
    ''' <summary>
    ''' First applies the store gate and then dispatches on jf_type_check. bIn becomes True only
    ''' when mdz_use is non-empty and CheckScInList finds no1 in it. A hit in mdz_lw then clears it.
    ''' When no1 is "ALL_" the gate is skipped, bIn stays False and the function returns False.
    ''' </summary>
    Private Function is_in_Use(ByVal dRow As DataRow, ByVal oSpInfo As sc0Info, ByVal sJzFs As String) As Boolean
        Dim bIn As Boolean = False
        If UCase(oSpInfo.no1.value) <> "ALL_" Then
            If dRow("mdz_use").ToString <> "" Then
                If CheckScInList(dRow("mdz_use").ToString, oSpInfo.no1.value) Then
                    bIn = True
                End If
            End If
            If dRow("mdz_lw").ToString <> "" Then
                If CheckScInList(dRow("mdz_lw").ToString, oSpInfo.no1.value) Then
                    bIn = False
                End If
            End If
        End If
        If bIn = False Then
            Return False
        End If
        ' F checks product fields, U checks program-defined types, GROUP checks product groups,
        ' and ZF or USER checks payment methods. Any other value rejects the rule.
        If UCase(dRow("jf_type_check").ToString) = "F" Then
            bIn = Me.check_In_Field(dRow, oSpInfo, "积分")
            Return bIn
        Else
            If UCase(dRow("jf_type_check").ToString) = "U" Then
                bIn = Me.check_in_U(dRow, oSpInfo, "积分")
                Return bIn
            Else
                If UCase(dRow("jf_type_check").ToString) = "GROUP" Then
                    bIn = Me.check_in_GROUP(dRow, oSpInfo, "积分")
                    Return bIn
                Else
                    If UCase(dRow("jf_type_check").ToString) = "ZF" Or UCase(dRow("jf_type_check").ToString) = "USER" Then
                        bIn = Me.check_in_ZF(dRow, oSpInfo, sJzFs, "积分")
                        Return bIn
                    Else
                        Return False
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same id and jf_type lookup as check_Jf_Type_Have, but it reports only whether such a row
    ''' exists.
    ''' </summary>
    Private Function check_use_Jftype_Have(ByVal dRow As DataRow) As Boolean
        Dim sWhere As String = ""
        sWhere = "id='{id}' and jf_type='{jf_type}'"
        sWhere = Replace(sWhere, "{id}", dRow("id").ToString)
        sWhere = Replace(sWhere, "{jf_type}", dRow("jf_type").ToString)
        Dim drr() As DataRow = dTab_Jf.Select(sWhere)
        If drr.Length > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' The multiplier is 1 when the Vip_Jf_FB table is missing or empty, or has no row for the rule
    ''' id. Otherwise it is the Val of the first matching row's jffb, so non-numeric text gives 0.
    ''' </summary>
    Private Function get_JF_FB(ByVal dRow As DataRow) As Decimal
        If _SaleCardItems(0).Vip_Jf_FB Is Nothing Then Return 1
        If _SaleCardItems(0).Vip_Jf_FB.Rows.Count <= 0 Then Return 1
        Dim drr() As DataRow = _SaleCardItems(0).Vip_Jf_FB.Select("id='" + dRow("id").ToString + "'")
        If drr.Length > 0 Then
            W_Log("本活动翻倍->" + dRow("jf_type").ToString + " " + dRow("id").ToString + "倍数【" + drr(0)("jffb").ToString + "】")
            Return Val(drr(0)("jffb").ToString)
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Unlike is_in_Use, bIn starts True, so "ALL_" passes the gate. A store that mdz_use leaves
    ''' out stays out; mdz_lw is read only for a store still in. For example, with mdz_use "S01" and
    ''' mdz_lw "S09", no1 "S02" is cleared by mdz_use and the rule does not apply.
    ''' </summary>
    Private Function is_in_lw(ByVal dRow As DataRow, ByVal oSpInfo As sc0Info) As Boolean
        Dim bIn As Boolean = True

        If UCase(oSpInfo.no1.value) <> "ALL_" Then
            If dRow("mdz_use").ToString <> "" Then
                If CheckScInList(dRow("mdz_use").ToString, oSpInfo.no1.value) Then
                    bIn = True
                Else
                    bIn = False
                End If
            End If
            If bIn AndAlso dRow("mdz_lw").ToString <> "" Then
                If CheckScInList(dRow("mdz_lw").ToString, oSpInfo.no1.value) Then
                    bIn = False
                Else
                    bIn = True
                End If
            End If
        End If
        If bIn = False Then
            Return False
        End If
        If UCase(dRow("jf_type_check").ToString) = "F" Then
            Return Me.check_In_Field(dRow, oSpInfo, "例外")
        Else
            If UCase(dRow("jf_type_check").ToString) = "U" Then
                Return Me.check_in_U(dRow, oSpInfo, "例外")
            Else
                If UCase(dRow("jf_type_check").ToString) = "GROUP" Then
                    Return Me.check_in_GROUP(dRow, oSpInfo, "例外")
                Else
                    Return False
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds the product description written into the log lines.
    ''' </summary>
    Private Function get_Sp_Show_String(ByVal oSpInfo As sc0Info) As String
        Return "  编号:" + oSpInfo.spno.value + " 名称:" + oSpInfo.longmc.value + " 分类:" + oSpInfo.flno.value + " 配送:" + oSpInfo.gz.value + " 供货商:" + oSpInfo.mrcs.value
    End Function
    ''' <summary>
    ''' jf_type chooses which product attribute is tested against bh_lists. SPNO, NO1 and GZ use
    ''' CheckScInList, MRCS uses a comma-separated InList, and FLNO uses check_in_Zsp. An unknown
    ''' type is logged and returns False.
    ''' </summary>
    Private Function check_In_Field(ByVal dRow As DataRow, ByVal oSpInfo As sc0Info, ByVal sType As String) As Boolean
        W_Log("检测(字段)->【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
        If UCase(dRow("jf_type").ToString) = "SPNO" Then
            If CheckScInList(dRow("bh_lists").ToString, oSpInfo.spno.value) Then
                W_Log("存在【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
                Return True
            End If
        End If
        If UCase(dRow("jf_type").ToString) = "NO1" Then
            If CheckScInList(dRow("bh_lists").ToString, oSpInfo.no1.value) Then
                W_Log("存在【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
                Return True
            End If
        End If
        If UCase(dRow("jf_type").ToString) = "MRCS" Then
            If StringHelper.InList(dRow("bh_lists").ToString, oSpInfo.mrcs.value, ",") Then
                W_Log("存在【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
                Return True
            End If
        End If
        If UCase(dRow("jf_type").ToString) = "GZ" Then
            If CheckScInList(dRow("bh_lists").ToString, oSpInfo.gz.value) Then
                W_Log("存在【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
                Return True
            End If
        End If
        If UCase(dRow("jf_type").ToString) = "FLNO" Then
            If StringHelper.check_in_Zsp(dRow("bh_lists").ToString, oSpInfo.flno.value) Then
                W_Log("存在【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
                Return True
            End If
        End If
        W_Log("字段检测!->不在【" + sType + "】中->" + dRow("jf_type").ToString + " " + dRow("id").ToString)
        Return False
    End Function

    Private Function check_in_GROUP(ByVal dRow As DataRow, ByVal oSpInfo As sc0Info, ByVal sType As String) As Boolean
        W_Log("检测(程序方式U)->" + dRow("jf_type").ToString)

        Dim sWhere As String = ""
        sWhere = "parentbz='@" + UCase(dRow("jf_Type").ToString) + "' and parentid='{parentid}' and spno='{spno}'"
        sWhere = Replace(sWhere, "{parentid}", dRow("bh_lists").ToString)
        sWhere = Replace(sWhere, "{spno}", oSpInfo.spno.value)

        ' Membership depends only on checkInSpGroup with bh_lists and the product number.
        If checkInSpGroup(dRow("bh_lists").ToString, oSpInfo.spno.value) Then
            W_Log("存在【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
            Return True
        Else
            W_Log("字段检测!->不在【" + sType + "】中->" + dRow("jf_type").ToString + " " + dRow("id").ToString)
            Return False
        End If
    End Function

    ''' <summary>
    ''' An ALL rule matches every item, and FLNO2 defers to the extra category table. Any other type
    ''' is logged and returns False.
    ''' </summary>
    Private Function check_in_U(ByVal dRow As DataRow, ByVal oSpInfo As sc0Info, ByVal sType As String) As Boolean
        W_Log("检测(程序方式U)->" + dRow("jf_type").ToString)
        If UCase(dRow("jf_Type").ToString) = "ALL" Then
            W_Log("存在【" + sType + "】" + dRow("jf_type").ToString + Me.get_Sp_Show_String(oSpInfo))
            Return True
        End If
        ' This branch returns its result without writing the closing not-found log line.
        If UCase(dRow("jf_type")) = "FLNO2" Then
            Dim bin As Boolean = check_Sp_In_ZspUserMx(dRow("bh_lists").ToString, oSpInfo.spno.value)
            Return bin
        End If
        W_Log("字段检测!->不在【" + sType + "】中->" + dRow("jf_type").ToString + " " + dRow("id").ToString)
        Return False
    End Function
    ''' <summary>
    ''' sJzFs is a comma-separated list of payment codes, and the rule matches if any code equals
    ''' jf_type, ignoring case. For example, "CASH,CARD" matches jf_type "card". An empty sJzFs
    ''' splits into one empty code.
    ''' </summary>
    Private Function check_in_ZF(ByVal dRow As DataRow, ByVal oSpInfo As sc0Info, ByVal sJzFs As String, ByVal sType As String) As Boolean
        Dim drr() As String = sJzFs.Split(","c)
        For Each sFsno As String In drr
            If UCase(dRow("jf_type")) = UCase(sFsno) Then
                Return True
            End If
        Next
        W_Log("字段检测!->不在【" + sType + "】中->" + dRow("jf_type").ToString + " " + dRow("id").ToString)
        Return False
    End Function
    ''' <summary>
    ''' When the zsp_Flno2 table is absent the result is False. Otherwise it loads every flno
    ''' recorded for the product under bz ZSP and returns True at the first one that check_in_Zsp
    ''' places in sGroups.
    ''' </summary>
    Private Function check_Sp_In_ZspUserMx(ByVal sGroups As String, ByVal sSpno As String) As Boolean
        '是否在自设品辅助分类中
        If Acc.CheckTableExist("zsp_Flno2") = False Then Return False
        Dim sSql As String = "select flno from zsp_Flno2 where bz='ZSP' and id='{spno}'"
        Dim dTab As DataTable = Nothing
        Dim sWhere As String = ""
        ' Single quotes in the product number are doubled so they stay inside the SQL literal.
        sSql = Replace(sSql, "{spno}", Replace(sSpno, "'", "''"))
        dTab = Acc.GetDataTable(sSql, "zsp_flno2")
        If dTab Is Nothing Then Return False
        If dTab.Rows.Count <= 0 Then Return False
        For Each drow As DataRow In dTab.Rows
            If StringHelper.check_in_Zsp(sGroups, drow("flno").ToString) Then
                W_Log("在辅助分类中存在->" + drow("flno").ToString + " 在 (" + sGroups + ")中")
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Validates the typed serial, pads it to the stored width, then reads that receipt's lines and
    ''' payments for the current Ny, Sc, Jqh and Sky. The result is delivered only through
    ''' LshSeekForm, because every path returns Nothing.
    ''' </summary>
    Public Function SeekLsh() As LshSeekClass
        If Val(XsUse.Text) <= 0 Then
            XsUse.DisplayText = "流水号输入错误!!"
            Return Nothing
        End If
        ' The serial must be below the current one; for example, with Lsh 125 a typed 130 or 125
        ' is rejected.
        If Val(XsUse.Text) >= Val(XsUse.Lsh) Then
            XsUse.DisplayText = "大于或等于当前流水号!"
            Return Nothing
        End If
        ' The serial is padded before the input box is cleared, since getLsh receives the typed
        ' text.
        Dim tem As String = getLsh(XsUse.Text)
        XsUse.Text = ""
        Dim oSeek As New LshSeekClass
        Dim sSql As String = ""
        Dim dTab As DataTable = Nothing
        Dim sWhere As String = ""
        Try
            oSeek.Lsh = tem
            Me.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.driver_open_mode)
            Me.AccXs.Open()
            sSql = "select bz,spno,longmc,tm,xssl,xsdj,zkje,xsje,onlyid,ctime from xs  where ny='{0}' and sc='{1}' and jqh='{2}' and sky='{3}' and lsh='{4}'"
            sSql = String.Format(sSql, XsUse.Ny, XsUse.Sc, XsUse.Jqh, XsUse.Sky, Replace(tem, "'", "''"))
            dTab = AccXs.GetDataTable(sSql, "Table")
            For Each drow As DataRow In dTab.Rows
                ' ctime is overwritten for each line, so it ends with the last row's value.
                oSeek.ctime = drow("ctime")
                Dim oshow As New XsShow
                oshow.Covert(XsUse.Ny, drow, AccXs)
                oSeek.XsItems.Add(oshow)
            Next
            sSql = "select fkfs,fkid,fkje from xsfk  where ny='{0}' and sc='{1}' and jqh='{2}' and sky='{3}' and lsh='{4}'"
            sSql = String.Format(sSql, XsUse.Ny, XsUse.Sc, XsUse.Jqh, XsUse.Sky, Replace(tem, "'", "''"))
            dTab = AccXs.GetDataTable(sSql, "Table")
            For Each drow As DataRow In dTab.Rows
                ' Direct conversions of column values; a DBNull or non-numeric value throws and is
                ' handled by the Catch below.
                Dim sFkfs As String = drow("fkfs")
                Dim sFkid As String = drow("fkid")
                Dim nFkje As Decimal = drow("fkje")
                Dim sFkshow As String = sFkfs + " " + sFkid + " 付款金额:" + nFkje.ToString
                oSeek.XsFkshow.Add(sFkshow)
            Next
            ' Raised only after both queries succeed; any exception instead shows the message and
            ' skips the event.
            RaiseEvent LshSeekForm(oSeek)
        Catch ex As Exception
            WriteError(ex, "")
            MsgBox(ex.Message)
        Finally
            Me.AccXs.Close()
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' The width comes from the LshWs setting but is never less than 6, so a setting of 4 gives 6.
    ''' The serial, the character "0" and the width are passed to AutoBh.
    ''' </summary>
    Private Function getLsh(ByVal sLsh As String) As String
        Dim nLshWs As Integer = Val(XsUse.Para.LshWs.Value)
        If nLshWs <= 6 Then
            nLshWs = 6
        End If
        Return MicrocodeStrIoClass.GetS.AutoBh(sLsh, "0", nLshWs)
    End Function

    ''' <summary>
    ''' Puts the amount nJe and points nJf to deduct onto oIC and shows the card dialog configured
    ''' from the card settings. It returns True and sets is_Sub_OK only when the dialog closes with
    ''' OK. Any exception is reported and returns False, and the dialog is always disposed.
    ''' </summary>
    Private Function Sub_IC_Card(ByVal oIC As ICCard_APP.ICProperty, ByVal nJe As Decimal, ByVal nJf As Decimal) As Boolean

        Dim frm As New ICCard_APP.frmScanICCard(AddressOf checkICCard_StateOk)
        Try
            ' Enum.Parse throws for a setting that is not an E_ICType name; the Catch turns that
            ' into False.
            frm.ICType = System.Enum.Parse(GetType(ICCard_APP.E_ICType), Me.XsUse.Para.ICCardType.Value)
            frm._CancKey = Me.XsUse._CancKey
            frm.IC_Work_Type = ICCard_APP.frmScanICCard.E_ICWorkType.XsSub
            oIC.Subje = nJe
            oIC.Subjf = nJf
            frm.ICMaker.TempIC_Property = oIC
            frm.sPassword = Me.XsUse.Para.ICCardPassword.Value
            ' The port text becomes a number, so "com3" becomes "COM3", then "3", then 3.
            frm.nPort = Val(Replace(UCase(Me.XsUse.Para.ICCardPort.Value), "COM", ""))
            frm.CompanyID = Me.XsUse.Para.ICCardQyId.Value
            frm.ShowDialog()
            If frm.DialogResult <> DialogResult.OK Then
                Return False
            End If
            oIC.is_Sub_OK = True
            Return True
        Catch ex As Exception
            ShowErr(ex, "")
            Return False
        Finally
            If frm IsNot Nothing Then frm.Dispose()
        End Try
    End Function

End Class
