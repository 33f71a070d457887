Imports smartOneLight.Tools
Imports seaPosTableInfo
Public Class VOU_Class
    ''' <summary>
    ''' Sale context that every basket read, item addition and payment posting in this class goes
    ''' through; the constructor sets it.
    ''' </summary>
    Public Me_Xs As XsSetInfo = Nothing
    Public Vou_Red_Last_Return As String = ""


    ''' <summary>
    ''' Backing store for the loaded promotions. Table 0 holds promotion headers keyed by id, table
    ''' 1 holds scanned vouchers keyed by pid plus id, and table 2 holds condition rows keyed by
    ''' pid.
    ''' </summary>
    Private _dSet_Vou As DataSet = Nothing

    ''' <summary>
    ''' Replacing the set disposes the previous one. It then runs Check_Data_Over, so a set whose
    ''' voucher table is empty is dropped at once and the screen indicator is refreshed.
    ''' </summary>
    Public Property dSet_Vou() As DataSet
        Get
            Return Me._dSet_Vou
        End Get
        Set(ByVal value As DataSet)
            If Me._dSet_Vou IsNot Nothing Then
                Me._dSet_Vou.Dispose()

                Me._dSet_Vou = Nothing
            End If

            Me._dSet_Vou = value

            Me.Check_Data_Over()
        End Set
    End Property


    ''' <summary>
    ''' Optional indicator controls. set_control does nothing until control_pic is assigned, and it
    ''' then also expects control_lab to be assigned.
    ''' </summary>
    Public control_pic As PictureBox = Nothing
    Public control_lab As Label = Nothing

    ''' <summary>
    ''' Removes the header for sPid only when no voucher rows under that pid remain in table 1. For
    ''' that reason callers delete the voucher and condition rows first.
    ''' </summary>
    Private Sub Del_Vou_Data_0(sPid As String)
        If Me.dSet_Vou Is Nothing Then
            Return
        End If
        Dim dFind_Row() As DataRow = Me.dSet_Vou.Tables(0).Select("id='" & sPid & "'")
        For Each row0 As DataRow In dFind_Row
            dFind_Row = Me.dSet_Vou.Tables(1).Select("pid='" & sPid & "'")
            If dFind_Row.Length <= 0 Then
                row0.Delete()
            End If
        Next
        ' AcceptChanges turns the Delete marks into real removals, so later Select and Rows.Count
        ' calls no longer see these rows.
        Me.dSet_Vou.Tables(0).AcceptChanges()
    End Sub
    ''' <summary>
    ''' Deletes the voucher row identified by the pid plus id pair and commits the removal.
    ''' </summary>
    Private Sub Del_Vou_Data_1(sPid As String, sId As String)
        If Me.dSet_Vou Is Nothing Then
            Return
        End If
        Dim dFind_Row() As DataRow = Me.dSet_Vou.Tables(1).Select("id='" & sId & "' and pid='" & sPid & "'")
        For Each row0 As DataRow In dFind_Row

            row0.Delete()

        Next
        Me.dSet_Vou.Tables(1).AcceptChanges()

    End Sub
    ''' <summary>
    ''' Same as Del_Vou_Data_1 but for condition rows in table 2.
    ''' </summary>
    Private Sub Del_Vou_Data_2(sPid As String, sId As String)
        If Me.dSet_Vou Is Nothing Then
            Return
        End If
        Dim dFind_Row() As DataRow = Me.dSet_Vou.Tables(2).Select("id='" & sId & "' and pid='" & sPid & "'")
        For Each row0 As DataRow In dFind_Row

            row0.Delete()

        Next
        Me.dSet_Vou.Tables(2).AcceptChanges()

    End Sub
    ''' <summary>
    ''' Accepts the comma-separated "pid:id" list that get_Vou_Id_List produces and cancels each
    ''' entry in turn.
    ''' </summary>
    Public Sub Canc_Vou_Data_PL(sVou_List As String)
        Dim sArr() As String = sVou_List.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each itm As String In sArr
            Me.Canc_Vou_Data(itm)
        Next

    End Sub
    ''' <summary>
    ''' Expects "pid:id". Input without a colon leaves no element at index 1, so the call throws
    ''' there.
    ''' </summary>
    Public Sub Canc_Vou_Data(sVou_id As String)
        Dim sPid As String = sVou_id.Split(":"c)(0)
        Dim sId As String = sVou_id.Split(":"c)(1)

        ' Voucher and condition rows go first so that Del_Vou_Data_0 can see whether the header
        ' still has vouchers; Check_Data_Over then drops the whole set if none remain.
        Me.Del_Vou_Data_1(sPid, sId)
        Me.Del_Vou_Data_2(sPid, sId)
        Me.Del_Vou_Data_0(sPid)
        Me.Check_Data_Over()

    End Sub
    ''' <summary>
    ''' Keeps the rule that a stored set always has at least one voucher row, then syncs the
    ''' on-screen indicator.
    ''' </summary>
    Private Sub Check_Data_Over()
        If Me.dSet_Vou Is Nothing Then
            Me.set_control()
            Return

        End If
        If Me.dSet_Vou.Tables(1).Rows.Count <= 0 Then
            Me._dSet_Vou.Dispose()
            Me._dSet_Vou = Nothing

        End If

        Me.set_control()
    End Sub
    ''' <summary>
    ''' Returns "OK" or a message to show the cashier. Only red-packet and cash-voucher modes have
    ''' conditions; every other mode passes.
    ''' </summary>
    Private Function check_Tj(dSet As DataSet) As String

        If dSet Is Nothing Then
            Return "数据集为空白"
        End If

        ' Reads only the first header row, so dSet must hold a single promotion, as Make_One_Dset
        ' builds it.
        Dim sVou_Mode As String = dSet.Tables(0).Rows(0).Item("vou_mode").ToString
        Dim sPid As String = dSet.Tables(0).Rows(0).Item("id").ToString
        Dim sRet As String = "OK"
        Select Case sVou_Mode
            Case "红包", "代金券"
                sRet = Me.check_tj_Red(dSet, sPid)
            Case Else
        End Select
        Return sRet
    End Function

    ''' <summary>
    ''' Works out the qualifying spend from the current basket and compares it with the header's
    ''' tj_je threshold. Having no condition rows at all means the voucher always qualifies.
    ''' </summary>
    Private Function check_tj_Red(dSet As DataSet, sPid As String) As String
        If dSet.Tables(2).Rows.Count <= 0 Then
            Return "OK"
        End If
        Dim dFind_Row_Main() As DataRow
        Dim dFind_Row_No() As DataRow
        Dim dHj As Decimal = 0
        Dim dTj_Je As Decimal = Val(dSet.Tables(0).Rows(0).Item("tj_je").ToString)
        Dim sTj_Spfl As String = ""
        Dim sTj_spno As String = ""
        ' Condition rows whose mode does not start with "SYS." list the goods that count. Rows
        ' whose mode starts with the nine-character "SYS.例外控制." prefix list goods that are
        ' excluded.
        dFind_Row_Main = dSet.Tables(2).Select("pid='" & sPid & "'and substring(mode,1,4)<>'SYS.'")
        dFind_Row_No = dSet.Tables(2).Select("pid='" & sPid & "'and substring(mode,1,9)='SYS.例外控制.'")
        ' With neither kind of row, the whole sale total from Hjje counts as qualifying spend.
        If dFind_Row_Main.Length <= 0 And dFind_Row_No.Length <= 0 Then
            dHj = Me.Me_Xs.Hjje(XsSetInfo.HjMode.XS)
        Else
            For Each itm As XsItemInfo In Me.Me_Xs.XsItems
                ' VB's And binds tighter than Or. An item is added when it matches an inclusion
                ' row, or when there are no inclusion rows at all.
                If dFind_Row_Main.Length > 0 And Me.check_in_Vou_Mode(itm, dFind_Row_Main) Or dFind_Row_Main.Length <= 0 Then
                    dHj += itm.Xs.xsje.value
                End If
                ' An excluded item is taken off again only when it was added. For example, with
                ' no inclusion rows, items of 30 and 20 where the 20 is excluded give 30 + 20 − 20
                ' = 30.
                If dFind_Row_No.Length > 0 And Me.check_in_Vou_Mode(itm, dFind_Row_No) AndAlso Me.check_in_Vou_Mode(itm, dFind_Row_Main) Then
                    dHj -= itm.Xs.xsje.value
                End If
            Next

        End If

        ' A zero or negative total means nothing in the basket qualified.
        If dHj <= 0 Then
            Return "红包使用条件未达成,可能没有购买指定商品"

        End If

        ' A threshold of zero or less means any positive qualifying spend is enough. For example,
        ' tj_je 100 with a spend of 80 is rejected.
        If dTj_Je > 0 Then

            If dHj < dTj_Je Then
                Return "未能达到红包使用条件需要【" & dTj_Je.ToString & "】元的消费"
            End If
        End If

        Return "OK"

    End Function
    ''' <summary>
    ''' Returns True if the item matches any of the given condition rows, and also when the array is
    ''' empty. The match kind comes from the third dot-separated part of the mode, and the value
    ''' comes from the row's id.
    ''' </summary>
    Public Function check_in_Vou_Mode(oItem As XsItemInfo, dFind_Row() As DataRow) As Boolean
        Dim sTj_Spfl As String = ""
        Dim sTj_spno As String = ""
        Dim sTj_flno As String = ""
        If dFind_Row.Length <= 0 Then
            Return True
        End If

        For Each row0 As DataRow In dFind_Row
            sTj_Spfl = row0.Item("mode").ToString
            ' A mode with fewer than three parts is compared as a whole, so it takes the kind only
            ' when the mode is the kind word itself.
            If sTj_Spfl.Split("."c).Length >= 3 Then
                sTj_Spfl = sTj_Spfl.Split("."c)(2)
            End If
            sTj_spno = row0.Item("id").ToString

            Select Case UCase(sTj_Spfl)
                Case "SPNO"
                    If UCase(oItem.Xs.spno.value) = sTj_spno Then
                        Return True
                    End If
                Case "FLNO"
                    sTj_flno = CType(oItem.Xs.flno.value, String)
                    ' Category match is by prefix. For example, a condition id "01" matches an
                    ' item whose flno is "0103".
                    If Mid(UCase(sTj_flno), 1, sTj_spno.Length) = UCase(sTj_spno) Then
                        Return True
                    End If
                Case "MRCS"
                    If UCase(oItem.Xs.mrcs.value) = sTj_spno Then
                        Return True
                    End If
                ' Group membership is looked up in the local database, once for each item and each
                ' group row.
                Case "CXGROUP"
                    If Me.checkIn_CXSpGroup(sTj_spno, CType(oItem.Xs.spno.value, String)) Then
                        Return True
                    End If

            End Select

        Next

        Return False
    End Function

    ''' <summary>
    ''' Looks up whether sSpno belongs to the promotion group sPId in Spgroupmx. Only a returned "Y"
    ''' counts as membership.
    ''' </summary>
    Private Function checkIn_CXSpGroup(sPId As String, sSpno As String) As Boolean
        Dim sWhere As String = ""

        ' Single quotes are doubled so both values stay inside their SQL string literals.
        sWhere = " Where parentid='" & Replace(sPId, "'", "''") & "' and parentbz='@CXGROUP' and spno='" & Replace(sSpno, "'", "''") & "'"
        Dim sSql As String = "select 'Y' from Spgroupmx  " & sWhere
        Dim sRet As String = ""

        ' When the table is missing, the problem is logged and shown to the cashier, and the item
        ' is treated as not in the group instead of raising an error.
        If Me.Me_Xs.Acc.CheckTableExist("Spgroupmx") = False Then
            smartOneLight.Tools.Write_Log("没有显现表 Spgroupmx !", "Vip", 1024000, "APP")
            MsgBox("没有发现【会员积分限制表】->(Spgroupmx),可以在空闲时全部下载数据解决此问题(000000+F4)")
            Return False
        End If

        sRet = Me.Me_Xs.Acc.RunOneOne(sSql, "V")

        If sRet <> "Y" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds "pid:id,pid:id" from every voucher row, in table order. Returns an empty string when
    ''' nothing is loaded.
    ''' </summary>
    Public Function get_Vou_Id_List() As String
        If Me.dSet_Vou Is Nothing Then
            Return ""
        End If
        Dim sRet As String = ""
        For Each row0 As DataRow In Me.dSet_Vou.Tables(1).Rows
            sRet &= row0.Item("pid").ToString & ":" & row0.Item("id").ToString & ","
        Next
        sRet = sRet.TrimEnd(","c)

        Return sRet

    End Function
    ''' <summary>
    ''' Each of these accessors returns an empty string when no set or no voucher row exists, so
    ''' callers can test for "" rather than catching errors.
    ''' </summary>
    Public Function get_First_fans_id() As String
        If Me.dSet_Vou Is Nothing Then
            Return ""
        End If
        If Me.dSet_Vou.Tables.Count <= 0 Then
            Return ""
        End If
        If Me.dSet_Vou.Tables(1) Is Nothing Then
            Return ""
        End If
        If Me.dSet_Vou.Tables(1).Rows.Count <= 0 Then
            Return ""
        End If
        Return Me.dSet_Vou.Tables(1).Rows(0).Item("fans_id").ToString
    End Function
    Public Function get_Last_fans_id() As String
        If Me.dSet_Vou Is Nothing Then
            Return ""
        End If
        If Me.dSet_Vou.Tables.Count <= 0 Then
            Return ""
        End If
        If Me.dSet_Vou.Tables(1) Is Nothing Then
            Return ""
        End If
        Dim iRows As Integer = Me.dSet_Vou.Tables(1).Rows.Count
        If iRows <= 0 Then
            Return ""
        End If
        Return Me.dSet_Vou.Tables(1).Rows(iRows - 1).Item("fans_id").ToString
    End Function
    ''' <summary>
    ''' Gives the first voucher's key in the same "pid:id" form that Canc_Vou_Data and the payment
    ''' lines use.
    ''' </summary>
    Public Function get_First_Pid_VouId() As String
        If Me.dSet_Vou Is Nothing Then
            Return ""
        End If
        If Me.dSet_Vou.Tables.Count <= 0 Then
            Return ""
        End If
        If Me.dSet_Vou.Tables(1) Is Nothing Then
            Return ""
        End If
        If Me.dSet_Vou.Tables(1).Rows.Count <= 0 Then
            Return ""
        End If
        Return Me.dSet_Vou.Tables(1).Rows(0).Item("pid").ToString & ":" & Me.dSet_Vou.Tables(1).Rows(0).Item("id").ToString
    End Function
    Public Function get_Last_Pid_VouId() As String
        If Me.dSet_Vou Is Nothing Then
            Return ""
        End If
        If Me.dSet_Vou.Tables.Count <= 0 Then
            Return ""
        End If
        If Me.dSet_Vou.Tables(1) Is Nothing Then
            Return ""
        End If
        Dim iRows As Integer = Me.dSet_Vou.Tables(1).Rows.Count
        If iRows <= 0 Then
            Return ""
        End If
        Return Me.dSet_Vou.Tables(1).Rows(iRows - 1).Item("pid").ToString & ":" & Me.dSet_Vou.Tables(1).Rows(iRows - 1).Item("id").ToString

    End Function

    ''' <summary>
    ''' Reads the promotion type from the first header row. Returns an empty string on any missing
    ''' level, which set_Vou_Data then treats as an unknown type.
    ''' </summary>
    Public Function get_Vou_Mode(dOne_Set As DataSet) As String
        If dOne_Set Is Nothing Then
            Return ""
        End If

        If dOne_Set.Tables.Count <= 0 Then
            Return ""
        End If

        If dOne_Set.Tables(0) Is Nothing Then
            Return ""
        End If
        If dOne_Set.Tables(0).Rows.Count <= 0 Then
            Return ""
        End If

        Return dOne_Set.Tables(0).Rows(0).Item("vou_mode").ToString

    End Function
    ''' <summary>
    ''' Returns the xs_info status of a loaded voucher: "NO-USE", empty, or "xs_deletesp" as set by
    ''' the pay and clear methods.
    ''' </summary>
    Public Function Get_XsInfo(sVouchers_Id As String) As String
        Dim sPid As String = ""
        Dim sId As String = ""
        If sVouchers_Id.Split(":"c).Length >= 2 Then
            sPid = sVouchers_Id.Split(":"c)(0)
            sId = sVouchers_Id.Split(":"c)(1)
        End If
        If sVouchers_Id = "" Then
            Return ""
        End If
        If Me.dSet_Vou Is Nothing Then
            Return ""
        End If
        Dim dFind_Row() As DataRow = Me.dSet_Vou.Tables(1).Select("id='" & sId & "' and pid='" & sPid & "'")
        If dFind_Row.Length <= 0 Then Return ""
        Return dFind_Row(0).Item("xs_info").ToString


    End Function
    ''' <summary>
    ''' Blocks a second scan of a voucher that is already loaded. Empty input is refused, and
    ''' anything is allowed while no set is loaded.
    ''' </summary>
    Public Function check_Can_Scan(sVouchers_Id As String) As Boolean
        Dim sPid As String = ""
        Dim sId As String = ""
        If sVouchers_Id.Split(":"c).Length >= 2 Then
            sPid = sVouchers_Id.Split(":"c)(0)
            sId = sVouchers_Id.Split(":"c)(1)
        End If
        If sVouchers_Id = "" Then
            Return False
        End If
        If Me.dSet_Vou Is Nothing Then
            Return True
        End If
        Dim dFind_Row() As DataRow = Me.dSet_Vou.Tables(1).Select("id='" & sId & "' and pid='" & sPid & "'")
        If dFind_Row.Length <= 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Merges a flash-sale or seckill promotion into the store, then adds its item to the basket at
    ''' the special price.
    ''' </summary>
    Public Function set_Vou_Data_flash_VOU(dSet As DataSet) As String
        Dim sRet As String = ""
        ' On first use the incoming set is copied in, and the merge below then deletes and
        ' re-imports those same rows.
        If Me.dSet_Vou Is Nothing Then
            Me.dSet_Vou = dSet.Copy
        End If

        If dSet.Tables.Count <= 0 Then
            Return "【抢购】数据集【表总数为0】"
        End If
        ' Rows sharing a key with incoming rows are removed first so the import cannot duplicate
        ' them. Headers come last because Del_Vou_Data_0 keeps a header while vouchers remain.
        For Each row0 As DataRow In dSet.Tables(1).Rows
            Me.Del_Vou_Data_1(row0.Item("pid").ToString, row0.Item("id").ToString)
        Next

        For Each row0 As DataRow In dSet.Tables(2).Rows
            Me.Del_Vou_Data_2(row0.Item("pid").ToString, row0.Item("id").ToString)
        Next

        For Each row0 As DataRow In dSet.Tables(0).Rows
            Me.Del_Vou_Data_0(row0.Item("id").ToString)
        Next

        Dim sCode As String = ""
        ' ImportRow copies each row, with its values and row state, into the table of the same
        ' position, so the incoming set must have the same three-table layout.
        For j As Integer = 0 To 2

            For Each row0 As DataRow In dSet.Tables(j).Rows
                Me.dSet_Vou.Tables(j).ImportRow(row0)
            Next

            Me.dSet_Vou.Tables(j).AcceptChanges()
        Next
        ' The indicator is refreshed before the item is added so the label already shows the new
        ' voucher count.
        Me.Check_Data_Over()
        Me.Vou_Flash_Sale(dSet)
        Return "OK"

    End Function
    ''' <summary>
    ''' Marks the matching voucher rows as "xs_deletesp". Returns "OK" when at least one row was
    ''' marked and "" otherwise.
    ''' </summary>
    Public Function Clear_Vou_Flash_Pay(sP_id As String, sVou_id As String) As String
        If Me.dSet_Vou Is Nothing Then
            Return ""
        End If
        If Me.dSet_Vou.Tables.Count <= 0 Then
            Return ""
        End If
        If Me.dSet_Vou.Tables(1) Is Nothing Then
            Return ""
        End If

        Dim dFind_Row() As DataRow = Me.dSet_Vou.Tables(1).Select("id='" & sVou_id & "' and pid='" & sP_id & "'")
        If dFind_Row.Length <= 0 Then
            Return ""
        End If

        For Each row0 As DataRow In dFind_Row
            row0.Item("xs_info") = "xs_deletesp"
        Next
        Me.dSet_Vou.Tables(1).AcceptChanges()
        Return "OK"


    End Function
    ''' <summary>
    ''' Takes only the first voucher row. It sets the quantity and item code, adds the item as a
    ''' sale, then passes pid and id to Flash_buy.
    ''' </summary>
    Public Function Vou_Flash_Sale(dOne_Dset As DataSet) As String
        If dOne_Dset Is Nothing Then
            Return "数据库为【空】."
        End If
        If dOne_Dset Is Nothing Then
            Return ""

        End If

        If dOne_Dset.Tables.Count <= 0 Then
            Return ""
        End If

        If dOne_Dset.Tables(1) Is Nothing Then
            Return ""

        End If

        If dOne_Dset.Tables(1).Rows.Count <= 0 Then
            Return ""
        End If
        Dim sSpno As String = ""
        Dim dPrice As Decimal = 0
        Dim dSl As Decimal = 0
        Dim sPid As String = ""
        Dim sId As String = ""

        sPid = dOne_Dset.Tables(1).Rows(0).Item("pid").ToString
        sId = dOne_Dset.Tables(1).Rows(0).Item("id").ToString
        sSpno = dOne_Dset.Tables(1).Rows(0).Item("spno").ToString

        dPrice = Val(dOne_Dset.Tables(1).Rows(0).Item("new_price").ToString)
        dSl = Val(dOne_Dset.Tables(1).Rows(0).Item("order_sl").ToString)

        ' Quantity and item code go through XsUse, the same input fields a normal entry uses,
        ' before AddSp reads them.
        Me.Me_Xs.XsUse.Xssl = dSl
        Me.Me_Xs.XsUse.Text = sSpno
        Me.Me_Xs.AddSp("销售", True, False, Nothing, Nothing, True, True)
        ' After AddSp has run, the input text is replaced with the special price before Flash_buy
        ' is called.
        Me.Me_Xs.XsUse.Text = dPrice.ToString
        Me.Me_Xs.Flash_buy(sPid, sId)

        Return "抢购完毕"


    End Function
    ''' <summary>
    ''' Merges a red-packet or cash-voucher set. The conditions are checked first, so a voucher that
    ''' fails them never enters the store.
    ''' </summary>
    Public Function set_Vou_Data_RED_VOU(dSet As DataSet) As String
        Dim sCheck_Result As String = ""
        sCheck_Result = Me.check_Tj(dSet)
        If sCheck_Result <> "OK" Then
            Return sCheck_Result
        End If
        If Me.dSet_Vou Is Nothing Then
            Me.dSet_Vou = dSet.Copy

        End If
        Dim sRet As String = ""

        If dSet.Tables.Count <= 0 Then
            Return "数据集【表总数为0】"
        End If
        For Each row0 As DataRow In dSet.Tables(1).Rows
            Me.Del_Vou_Data_1(row0.Item("pid").ToString, row0.Item("id").ToString)
        Next

        For Each row0 As DataRow In dSet.Tables(2).Rows
            Me.Del_Vou_Data_2(row0.Item("pid").ToString, row0.Item("id").ToString)
        Next

        For Each row0 As DataRow In dSet.Tables(0).Rows
            Me.Del_Vou_Data_0(row0.Item("id").ToString)
        Next

        Dim sCode As String = ""
        For j As Integer = 0 To 2

            For Each row0 As DataRow In dSet.Tables(j).Rows
                Me.dSet_Vou.Tables(j).ImportRow(row0)
            Next

            Me.dSet_Vou.Tables(j).AcceptChanges()
        Next
        Me.Check_Data_Over()
        ' Both pay routines run after every merge. Payments already posted are skipped by
        ' check_Have_Xsfk, so only new or newly qualifying vouchers produce payments.
        Me.Vou_Flash_Pay("")
        Me.Vou_Red_Pay("")
        Return "OK"

    End Function
    ''' <summary>
    ''' Routes a downloaded set by its vou_mode. Any other mode returns the default unknown-type
    ''' message without changing anything.
    ''' </summary>
    Public Function set_Vou_Data(dSet As DataSet) As String
        If dSet Is Nothing Then
            Return "服务器返回空数据"
        End If
        Dim sRet As String = "活动类型不明确!!"

        Dim sRED_VOU_Mode As String = Me.get_Vou_Mode(dSet)

        If sRED_VOU_Mode = "红包" Or sRED_VOU_Mode = "代金券" Then
            sRet = Me.set_Vou_Data_RED_VOU(dSet)
        End If
        ' Flash-sale and seckill promotions are refused unless the checkout is in sales-document
        ' mode.
        If sRED_VOU_Mode = "抢购" Or sRED_VOU_Mode = "秒杀" Then
            If CType(Me.Me_Xs.XsMode, Integer) <> XsSetInfo.XsModeType.销售单 Then
                Return "结账方式不允许扫描【抢购】"
            End If
            sRet = Me.set_Vou_Data_flash_VOU(dSet)
        End If
        Return sRet

    End Function

    ''' <summary>
    ''' Shows or hides both controls according to whether a set is loaded. The label reads the first
    ''' header's ms text followed by the voucher count in brackets, for example ms【3】.
    ''' </summary>
    Private Sub set_control()
        If Me.control_pic Is Nothing Then
            Return
        End If
        Me.control_pic.Visible = Me.dSet_Vou IsNot Nothing
        Me.control_lab.Visible = Me.dSet_Vou IsNot Nothing
        Me.control_lab.Text = ""
        If Me.dSet_Vou Is Nothing Then
            Return
        End If
        Dim sMs As String = "【活动进行中】"

        ' Only the first header row supplies the text. The generic "in progress" text stays when
        ' there are no header rows.
        For Each row0 As DataRow In Me.dSet_Vou.Tables(0).Rows
            sMs = row0.Item("ms").ToString & "【" & Me.dSet_Vou.Tables(1).Rows.Count.ToString & "】"
            Exit For
        Next

        Me.control_lab.Text = sMs
    End Sub

    ''' <summary>
    ''' Assigning Nothing through the property also runs Check_Data_Over, which hides the indicator.
    ''' </summary>
    Public Sub clearMe()
        If Me.dSet_Vou IsNot Nothing Then
            Me.dSet_Vou.Dispose()
            Me.dSet_Vou = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public Function get_Return() As String


        Return ""
    End Function

    ''' <summary>
    ''' The sale context must not be Nothing, because condition checks, item additions and payments
    ''' all call into it.
    ''' </summary>
    Public Sub New(oxS_iNFO As XsSetInfo)

        Me.Me_Xs = oxS_iNFO
    End Sub

    ''' <summary>
    ''' Builds a standalone set with one header, one voucher and all of that promotion's condition
    ''' rows, in the form check_Tj expects. Returns Nothing when nothing is loaded or on error.
    ''' </summary>
    Private Function Make_One_Dset(sPid As String, sId As String) As DataSet
        If Me.dSet_Vou Is Nothing Then
            Return Nothing
        End If
        Dim dSet As DataSet = Nothing
        Try
            ' Clone copies the schema only, so just the selected rows end up in the result.
            dSet = Me.dSet_Vou.Clone
            Dim dFind_Row() As DataRow

            dFind_Row = Me.dSet_Vou.Tables(0).Select("id='" & sPid & "'")
            For Each row0 As DataRow In dFind_Row
                dSet.Tables(0).ImportRow(row0)
            Next

            dFind_Row = Me.dSet_Vou.Tables(1).Select("id='" & sId & "' and pid='" & sPid & "'")
            For Each row0 As DataRow In dFind_Row
                dSet.Tables(1).ImportRow(row0)
            Next

            dFind_Row = Me.dSet_Vou.Tables(2).Select("pid='" & sPid & "'")
            For Each row0 As DataRow In dFind_Row
                dSet.Tables(2).ImportRow(row0)
            Next

            ' A Copy is returned because the Finally block disposes the clone.
            Return dSet.Copy

        Catch ex As Exception
            smartOneLight.Tools.ShowErr(ex, "")
            Return Nothing
        Finally
            If dSet IsNot Nothing Then
                dSet.Dispose()

            End If

        End Try

    End Function
    ''' <summary>
    ''' Sets each voucher's xs_info to "NO-USE", then clears the mark for every voucher that a
    ''' basket item bought as a flash sale. Posts a payment for each such voucher that has not been
    ''' paid yet.
    ''' </summary>
    Public Function Vou_Flash_Pay(Optional sCall_By As String = "") As String
        If Me.dSet_Vou Is Nothing Then
            Return "数据库为【空】."

        End If

        If Me.dSet_Vou.Tables.Count <= 0 Then
            Return ""

        End If

        If Me.dSet_Vou.Tables(1) Is Nothing Then
            Return ""

        End If
        Dim sPid As String = ""
        Dim sId As String = ""
        Dim dJe As Decimal = 0
        Dim sST As String = "抢购"

        Dim sXskz As String = ""
        For Each row1 As DataRow In Me.dSet_Vou.Tables(1).Rows
            row1.Item("xs_info") = "NO-USE"
        Next
        Me.dSet_Vou.Tables(1).AcceptChanges()
        ' Items link to their voucher through Voubuy_P_id and Voubuy_Vou_id. Only items carrying
        ' the flash_Vou state are considered.
        For Each itm As XsItemInfo In Me.Me_Xs.XsItems

            For Each sItem As M_SaleStateItem In itm.State.M_State
                If sItem.Id = XsItemState.flash_Vou Then
                    sPid = itm.Voubuy_P_id
                    sId = itm.Voubuy_Vou_id
                    Dim dFind_Row() As DataRow = Me.dSet_Vou.Tables(1).Select("id='" & sId & "' and pid='" & sPid & "'")
                    If dFind_Row.Length <= 0 Then
                        Continue For
                    End If
                    For Each row1 As DataRow In dFind_Row
                        row1.Item("xs_info") = ""
                    Next
                    ' The payment amount is the special price times the ordered quantity. For
                    ' example, 8.5 × 2 gives 17.
                    dJe = Val(dFind_Row(0).Item("new_price").ToString) * Val(dFind_Row(0).Item("order_sl").ToString)

                    ' The "pid:id" key is what check_Have_Xsfk matches against existing payment
                    ' lines, so repeated calls post each voucher once.
                    If Me.check_Have_Xsfk(sPid & ":" & sId) = False Then
                        sXskz = "OK:ID=" & sId & ",Pid=" & sPid & ",Je=" & dJe.ToString & ",ST=抢购"
                        Me.Me_Xs.JzFs("VOU", sXskz, sCall_By)

                    End If

                    Me.dSet_Vou.Tables(1).AcceptChanges()

                End If

            Next

        Next
        Return "抢购支付"
    End Function
    ''' <summary>
    ''' Re-checks every loaded red-packet voucher against the current basket and posts the header's
    ''' je amount for each one that qualifies and is not yet paid.
    ''' </summary>
    Public Function Vou_Red_Pay(Optional sCall_By As String = "") As String


        If Me.dSet_Vou Is Nothing Then
            Return "数据库为【空】."

        End If

        Dim sPid As String = ""
        Dim sId As String = ""
        Dim sXskz As String = ""
        Dim sST As String = "红包"
        Dim sRet As String = ""
        Dim dFind_Row_Pid() As DataRow

        ' Only headers whose mode is exactly 红包 are selected here.
        Dim dFind_Row_Vou() As DataRow = Me.dSet_Vou.Tables(0).Select("vou_mode='" & sST & "'")
        Dim dSet_Vou_One As DataSet

        For Each row0 As DataRow In dFind_Row_Vou
            sPid = row0.Item("id").ToString
            Dim sJe As String = row0.Item("je").ToString

            dFind_Row_Pid = dSet_Vou.Tables(1).Select("pid='" & sPid & "'")
            For Each row1 As DataRow In dFind_Row_Pid
                sId = row1.Item("id").ToString

                ' Each voucher is checked on its own copy of the data. A Nothing result makes
                ' check_Tj return a message, and the voucher is skipped.
                dSet_Vou_One = Me.Make_One_Dset(sPid, sId)

                sRet = check_Tj(dSet_Vou_One)

                If sRet = "OK" Then
                    If Me.check_Have_Xsfk(sPid & ":" & sId) = False Then
                        sXskz = "OK:ID=" & sId & ",Pid=" & sPid & ",Je=" & sJe & ",ST=红包"
                        Me.Me_Xs.JzFs("VOU", sXskz, sCall_By)

                    End If

                End If

            Next
        Next
        Return "红包用完"

    End Function
    ''' <summary>
    ''' Looks through the sale's payment lines for one whose upper-cased fkxx equals the "pid:id"
    ''' key.
    ''' </summary>
    Private Function check_Have_Xsfk(sFkxx As String) As Boolean
        For Each itm As XsfkItemInfo In Me.Me_Xs.XsFkItems
            If UCase(itm.Xsfk.fkxx.value) = sFkxx Then
                Return True
            End If
        Next
        Return False
    End Function


End Class
