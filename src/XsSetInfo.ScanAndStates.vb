Imports DbFactory

Partial Public Class XsSetInfo
    Implements IDisposable
#Region "检查扫入内容"
    ''' <summary>
    ''' Sends one batch of five queries and resolves the scan in priority order: a direct bz match
    ''' in the product table first, then a match on the padded product code, then a bundle code from
    ''' tmz. Returns Nothing and raises ShowMust when nothing matches.
    ''' </summary>
    Private Function ScanSp(ByVal sText As String) As GetSpClass
        Dim DtReAd As System.Data.DataSet
        Dim Aa = New GetSpClass
        Dim sql As String = ""
        Dim sCode As String = ""
        ' The padded code is used only by the last query, so a scan can match either as a bz value
        ' or as a product number.
        sCode = MicrocodeShared.MicrocodeStrIoClass.GetS.AutoBh(sText, "0", Me.P_spnoLen)
        ' Single quotes are doubled so the scanned text can sit inside a SQL string literal.
        Dim sKey As String = Replace(sText, "'", "''")
        Dim sCodeKey As String = Replace(sCode, "'", "''")
        Acc.SetMode(0)
        If Acc.meType = DbFactory.DbFactory.DbType.Sqlite Then
            ' The result of this first statement is never read; it fills the first slot, Sky, in
            ' the table-name list passed to getDataSet, so the later result sets line up with
            ' their names.
            sql = "select  sc from sky where sc='!@#!' limit 0,1;"
            sql = sql & "select * from {0} where bz='" & sKey & "' and no1='" & Me.XsUse.Para.Scno.Value & "' limit 0,1;"
            sql = sql & "select  * from tmz where bz='" & sKey & "' limit 0,1;"
            ' The product row found through the bundle table: the spno that tmz maps this bz to,
            ' restricted to the current store's no1.
            sql = sql & "select  * from {0} where spno=(select  spno from tmz where bz='" & sKey & "' limit 0,1 ) and no1='" & Me.XsUse.Para.Scno.Value & "' limit 0,1;"
            sql = sql & "select   * from {0} where spno='" & sCodeKey & "' and no1='" & Me.XsUse.Para.Scno.Value & "' limit 0,1"
        Else
            sql = "select top 1 sc from sky where sc='!@#!';"
            sql = sql & "select Top 1 * from {0} where bz='" & sKey & "' and no1='" & Me.XsUse.Para.Scno.Value & "';"
            sql = sql & "select top 1 * from tmz where bz='" & sKey & "';"
            sql = sql & "select top 1 * from {0} where spno=(select top 1 spno from tmz where bz='" & sKey & "') and no1='" & Me.XsUse.Para.Scno.Value & "';"
            sql = sql & "select top 1 * from {0} where spno='" & sCodeKey & "' and no1='" & Me.XsUse.Para.Scno.Value & "'"
        End If
        ' Every {0} placeholder becomes the configured product table name, so all three product
        ' lookups read the same table.
        sql = String.Format(sql, Me.XsUse.Para.SpTableName)
        ' The names are assigned to the five result sets in order; the code below reads the tables
        ' only by these names.
        DtReAd = Acc.getDataSet(sql, {"Sky", "bz", "tmz", "tmzspno", "spno"})
        ' A tmz row alone does not count as a hit; the product must exist in the product table
        ' through bz, the bundle mapping or the padded code.
        If DtReAd.Tables("bz").Rows.Count <= 0 And DtReAd.Tables("tmzspno").Rows.Count <= 0 And DtReAd.Tables("spno").Rows.Count <= 0 Then '无法找到该商品
            DtReAd.Dispose()
            Me.XsUse.DisplayText = "无法找到商品信息->" & sText
            Say("没有找到此商品!请点击【返回】重新扫描", 1)
            RaiseEvent ShowMust("无法找到商品信息->" & sText)
            Aa = Nothing
            Return Nothing
        End If
        If DtReAd.Tables("BZ").Rows.Count > 0 Then
            Aa.dRow = DtReAd.Tables("bz").Rows(0)
            DtReAd.Dispose()
            Return Aa
        End If
        ' A match on the padded product code wins over a bundle code when both exist.
        If DtReAd.Tables("spno").Rows.Count > 0 Then
            Aa.dRow = DtReAd.Tables("spno").Rows(0)
            DtReAd.Dispose()
            Return Aa
        End If
        ' Reaching this branch means bz and spno were both empty, so the check above guarantees
        ' tmzspno has a row for the reads below.
        If DtReAd.Tables("tmz").Rows.Count > 0 Then
            ' Values are copied from the bundle row: dysl, Yhje, and the description fields ms,
            ' spgg and dw. Tmz marks the result as coming from a bundle code so later code can
            ' tell it apart.
            Aa.nDySl = Val(DtReAd.Tables("tmz").Rows(0).Item("dysl").ToString)
            Aa.nYh = Val(DtReAd.Tables("tmz").Rows(0).Item("Yhje").ToString)
            Aa.Tmz = True
            Aa.tmz_mc = DtReAd.Tables("tmz").Rows(0).Item("ms").ToString
            Aa.tmz_spgg = DtReAd.Tables("tmz").Rows(0).Item("spgg").ToString
            Aa.tmz_dw = DtReAd.Tables("tmz").Rows(0).Item("dw").ToString
            ' sl1 from the mapped product row is added on top of the bundle's Yhje.
            Aa.nYh += Val(DtReAd.Tables("tmzspno").Rows(0).Item("sl1").ToString)
            Aa.dRow = DtReAd.Tables("tmzspno").Rows(0)
            DtReAd.Dispose()
            Return Aa
        End If

        Return Nothing
    End Function
#Region "条码秤扫描"
    ''' <summary>
    ''' Decodes a price-embedded scale label. The product code is cut from a fixed position and
    ''' padded to 8, the product is looked up in the current store, and the amount and, in Ts18
    ''' mode, the quantity are read from fixed digit ranges of the label.
    ''' </summary>
    Private Function ScanTmc(ByVal sText As String) As XsSetInfo.GetSpClass
        Dim Aa As XsSetInfo.GetSpClass = New XsSetInfo.GetSpClass()
        Dim sCode As String = ""
        Dim Lsj As Decimal = Decimal.Zero
        Acc.SetMode(0)
        Aa.TmC = True
        Aa.nYh = 0
        ' Mid is 1-based and takes a start and a length, so Tend acts as a length. With Tstart 3
        ' and Tend 5, the text "2812345000990" gives "12345".
        sCode = Mid(sText, Val(Me.XsUse.Para.Tstart.Value), Val(Me.XsUse.Para.Tend.Value))
        sCode = MicrocodeShared.MicrocodeStrIoClass.GetS.AutoBh(sCode, "0", 8)
        Dim Dt As DataTable
        Dim sql As String = ""
        If Acc.meType = DbFactory.DbFactory.DbType.Sqlite Then
            sql = "select * from {0} where spno='" & Replace(sCode, "'", "''") & "' and no1='" & Me.XsUse.Para.Scno.Value & "' Limit 0,1"
        Else
            sql = "select top 1 * from {0} where spno='" & Replace(sCode, "'", "''") & "' and no1='" & Me.XsUse.Para.Scno.Value & "'"
        End If
        sql = String.Format(sql, Me.XsUse.Para.SpTableName)

        ' On success Dt is not disposed, because the returned dRow is one of its rows.
        Dt = Acc.GetDataTable(sql, "Table")
        If Dt.Rows.Count <= 0 Then '无法找到该商品
            Dt.Dispose()
            Me.XsUse.DisplayText = "无法找到商品信息->" & sCode
            Say("没有找到此商品!请点击【返回】重新扫描", 1)
            RaiseEvent ShowMust("无法找到商品信息->" & sCode)
            Aa = Nothing
            Return Nothing
        End If
        Lsj = MicrocodeShared.MicrocodeStrIoClass.GetS.CNT(Dt.Rows(0).Item("lsj"))
        ' A zero retail price is rejected because the non-Ts18 path divides the label amount by
        ' lsj to get the weight.
        If Lsj = 0 Then
            Dt.Dispose()
            Me.XsUse.DisplayText = "零售价为【0】无法计算条码秤条码的称重量!!"
            RaiseEvent ShowMust("零售价为【0】无法计算条码秤条码的称重量!!")
            Aa = Nothing
            Return Nothing
        End If
        '金额的取值
        Aa.nXsje = Val(Mid(sText, Val(Me.XsUse.Para.Tjstart.Value), Val(Me.XsUse.Para.Tjend.Value))) / 100
        ' In Ts18 mode the quantity is read from the label in thousandths ("01500" gives 1.5).
        ' Otherwise the quantity is derived as amount / lsj to three decimals; for example, 10.00
        ' / 3.00 gives 3.333.
        If UCase(Me.XsUse.Para.Ts18.Value) = "Y" Then
            Aa.nXssl = Val(Mid(sText, Val(Me.XsUse.Para.TSstart.Value), Val(Me.XsUse.Para.TSend.Value))) / 1000
        Else
            Aa.nXssl = Format(Aa.nXsje / Lsj, "######0.000")
        End If
        ' In Ts18 mode the label amount moves to nYh and the sale amount is recomputed from
        ' quantity × lsj. For example, quantity 1.5 at lsj 8 gives nXsje 12, while nYh keeps the
        ' label's 12.5.
        If UCase(Me.XsUse.Para.Ts18.Value) = "Y" Then
            '18(台)秤
            Aa.nYh = Aa.nXsje
            Aa.nXsje = Aa.nXssl * Lsj
        End If
        Aa.dRow = Dt.Rows(0)
        Return Aa
    End Function
#End Region


    ''' <summary>
    ''' The scale-label path is taken only when CheckIfTmc accepts the text; every other scan goes
    ''' through the barcode, product-code and bundle lookups.
    ''' </summary>
    Private Function GetSp(ByVal stext As String) As GetSpClass
        If Me.CheckIfTmc(stext) = False Then
            Return ScanSp(stext)
        Else
            Return ScanTmc(stext)
        End If
    End Function
#End Region
    Private Sub AddSpToShow(ByVal dRow As DataRow)

    End Sub
    ''' <summary>
    ''' 检查内容是否一个条码称值的内容,一个合法的条码称值内容必须符合下列几种情况..
    ''' 1>内容长度必须等于在系统设置中的 XsUse.Para.Tlen.Value 所设定的内容
    ''' 2>输入的内容必须以系统设置中的 XsUse.Para.Tsign.Value 标志信息开头
    ''' </summary>
    Private Function CheckIfTmc(ByVal sText As String) As Boolean
        ' The length must equal Tlen exactly; if Tlen is not numeric, Val gives 0 and no scanned
        ' text can pass.
        If sText.Length <> Val(Me.XsUse.Para.Tlen.Value) Then
            Return False
        End If
        Dim sTs As String = Me.XsUse.Para.Tsign.Value
        ' Compares the leading characters of the text, as many as the Tsign value has, against
        ' Tsign.
        Dim sCheck As String = Mid(sText, 1, sTs.Length)
        If sCheck = sTs Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Fills a sale line from the product record, then sets its quantity from XsUse.Xssl, its unit
    ''' price from lsj and its amount. It stamps the sale context and identifiers, and finally calls
    ''' AddUseSl with the product number and quantity.
    ''' </summary>
    Private Sub SetXsInfo(ByVal sXsBz As String, ByRef oXsInfo As seaPosTableInfo.xsInfo, ByVal oSc0Info As seaPosTableInfo.sc0Info, ByVal ogetSp As GetSpClass, ByVal osetValue As DZCdata)
        Me.XjOk = False
        Me.CopySpxxToXs(oXsInfo, oSc0Info)
        oXsInfo.tm.value = oSc0Info.bz.value
        oXsInfo.bz.value = sXsBz
        oXsInfo.xssl.value = Me.XsUse.Xssl
        oXsInfo.tm.value = oSc0Info.bz.value
        oXsInfo.xsdj.value = oSc0Info.lsj.value
        Dim nXsje As Decimal = 0
        If ogetSp IsNot Nothing Then
            ' Scale labels keep the amount decoded from the label. All other lines use xsdj × xssl
            ' + zkje; for example, 3.35 × 3 + (-0.50) gives 9.55. Both are rounded to cents with
            ' halves going away from zero, so 2.345 becomes 2.35.
            If ogetSp.TmC = True Then
                nXsje = ogetSp.nXsje
                nXsje = Math.Round(nXsje, 2, MidpointRounding.AwayFromZero)
                oXsInfo.xsje.value = nXsje
            Else
                nXsje = (oXsInfo.xsdj.value * oXsInfo.xssl.value) + oXsInfo.zkje.value
                nXsje = Math.Round(nXsje, 2, MidpointRounding.AwayFromZero)
                oXsInfo.xsje.value = nXsje
            End If
        Else
            nXsje = (oXsInfo.xsdj.value * oXsInfo.xssl.value) + oXsInfo.zkje.value
            nXsje = Math.Round(nXsje, 2, MidpointRounding.AwayFromZero)
            oXsInfo.xsje.value = nXsje
        End If
        If osetValue IsNot Nothing Then
            ' -1 means no override. Any other nJe, including 0, replaces the computed amount.
            If osetValue.nJe <> -1 Then
                oXsInfo.xsje.value = osetValue.nJe
            End If
        End If
        Dim AAA As DateTime = DateTime.Now
        Try
            AAA = DateTime.Parse(Me.XsUse.Ny)
        Catch ex As Exception
            AAA = DateTime.Now
        End Try
        ' ym and yy take the first six and four characters of Ny after its dashes are removed; ny
        ' keeps the text unchanged.
        oXsInfo.ym.value = Mid(Replace(Me.XsUse.Ny, "-", ""), 1, 6)
        oXsInfo.yy.value = Mid(Replace(Me.XsUse.Ny, "-", ""), 1, 4)
        oXsInfo.ny.value = Me.XsUse.Ny
        oXsInfo.jqh.value = Me.XsUse.Para.Skjno.Value
        oXsInfo.sky.value = Me.XsUse.NowKey.SkyId
        oXsInfo.lsh.value = Me.XsUse.Lsh
        oXsInfo.sc.value = Me.XsUse.Para.Scno.Value
        ' ctime is the current clock time in 24-hour form, independent of Ny.
        oXsInfo.ctime.value = Format(DateTime.Now, "HH:mm:ss")
        oXsInfo.fph.value = Me.XsUse.FpNow
        ' Every line gets a fresh GUID, so two lines for the same product stay distinct.
        oXsInfo.onlyid.value = Guid.NewGuid.ToString

        '添加小票的时间
        oXsInfo.SetDateTime()
        AddUseSl(oXsInfo.spno.value, oXsInfo.xssl.value)
    End Sub

    ''' <summary>
    ''' Copies the product record's fields onto the sale line one by one. Note that hcj is filled
    ''' from psj rather than a field of the same name.
    ''' </summary>
    Private Sub CopySpxxToXs(ByVal oXsInfo As seaPosTableInfo.xsInfo, ByVal oSc0Info As seaPosTableInfo.sc0Info)
        oXsInfo.flno.value = oSc0Info.flno.value
        oXsInfo.spno.value = oSc0Info.spno.value
        oXsInfo.mc.value = oSc0Info.mc.value
        oXsInfo.longmc.value = oSc0Info.longmc.value
        oXsInfo.spgg.value = oSc0Info.spgg.value
        oXsInfo.dw.value = oSc0Info.dw.value
        oXsInfo.jhj.value = oSc0Info.jhj.value
        oXsInfo.dxj.value = oSc0Info.dxj.value
        oXsInfo.pfj.value = oSc0Info.pfj.value
        oXsInfo.lsj.value = oSc0Info.lsj.value
        oXsInfo.hyj.value = oSc0Info.hyj.value
        oXsInfo.hcj.value = oSc0Info.psj.value
        oXsInfo.mrcs.value = oSc0Info.mrcs.value
        oXsInfo.sl.value = oSc0Info.sl.value
        oXsInfo.kcsl.value = oSc0Info.kcsl.value
        oXsInfo.dssl.value = oSc0Info.dssl.value
        oXsInfo.bf.value = oSc0Info.bf.value
        oXsInfo.lcid.value = oSc0Info.lcid.value
        oXsInfo.bmid.value = oSc0Info.bmid.value
        oXsInfo.gz.value = oSc0Info.gz.value
        oXsInfo.pjjhj.value = oSc0Info.pjjhj.value
        oXsInfo.tbcb.value = oSc0Info.tbcb.value
        oXsInfo.spzbj.value = oSc0Info.spzbj.value
        oXsInfo.spsx.value = oSc0Info.spsx.value
        oXsInfo.ifkd.value = oSc0Info.ifkd.value
        oXsInfo.kdl.value = oSc0Info.kdl.value
        oXsInfo.ifzy.value = oSc0Info.ifzy.value
        oXsInfo.ifsx.value = oSc0Info.ifsx.value
        oXsInfo.ifzz.value = oSc0Info.ifzz.value
        oXsInfo.ifyc.value = oSc0Info.ifyc.value
        oXsInfo.bzbz1.value = oSc0Info.bzbz1.value
        oXsInfo.bzbz2.value = oSc0Info.bzbz2.value
        oXsInfo.ifdel.value = oSc0Info.ifdel.value
        oXsInfo.cd.value = oSc0Info.cd.value
        oXsInfo.pp.value = oSc0Info.pp.value
        oXsInfo.fdl.value = oSc0Info.fdl.value
        oXsInfo.fdje.value = oSc0Info.fdje.value
        oXsInfo.tcl.value = oSc0Info.tcl.value
    End Sub
    ''' <summary>
    ''' Overwrites the values of a state item already held by the line, then refreshes the line
    ''' through SetXsValue. Always returns "CHG".
    ''' </summary>
    Private Function SetMStateNewValue(ByRef oMState As M_SaleStateItem, ByVal oXsItem As XsItemInfo, ByVal oJe As Decimal, ByVal nJe As Decimal, ByVal oSl As Decimal, ByVal nSl As Decimal, ByVal nValue As Decimal, ByVal nZk As Decimal, ByVal oLsj As Decimal, ByVal nLsj As Decimal, ByVal dIfOnLy As Boolean, ByVal sMs As String, ByVal sMode As String, ByVal oVipItem As VipTableInfo.Yw_ListsInfo) As String
        oMState.IfOnly = dIfOnLy
        oMState.oldJe = oJe
        oMState.newJe = nJe
        oMState.oldSl = oSl
        oMState.newSl = nSl
        oMState.oldLsj = oLsj
        oMState.Value = nValue
        oMState.ZKL = nZk
        oMState.newLsj = nLsj
        oMState.Ms = sMs
        oMState.VipItem = oVipItem
        Me.SetXsValue(oXsItem)
        Return "CHG"
    End Function

    ''' <summary>
    ''' Builds a new state item of kind sId and lets the line's state list decide through
    ''' Set_MState, given the mode and the ShowYhInfo setting, whether it is added or merged. other2
    ''' carries the VIP item id, or an empty string when there is no VIP item. The result of
    ''' Set_MState is returned; on "CHG" the new item is dropped.
    ''' </summary>
    Private Function SetXsMState(ByVal sId As XsItemState, ByVal oXsItem As XsItemInfo, ByVal oJe As Decimal, ByVal nJe As Decimal, ByVal oSl As Decimal, ByVal nSl As Decimal, ByVal nValue As Decimal, ByVal nZk As Decimal, ByVal oLsj As Decimal, ByVal nLsj As Decimal, ByVal dIfOnLy As Boolean, ByVal sMs As String, ByVal sMode As String, ByVal oVipItem As VipTableInfo.Yw_ListsInfo, ByVal oLyclass As LyClass) As String

        Dim Mstate As M_SaleStateItem
        Dim sReturn As String = "ADD"
        Mstate = New M_SaleStateItem(sId)
        If oVipItem IsNot Nothing Then
            Mstate.other2 = oVipItem.id.value
        Else
            Mstate.other2 = ""
        End If
        Mstate.cstTime_Id = oXsItem.cstTime_Id
        Mstate.IfOnly = dIfOnLy
        Mstate.oldJe = oJe
        Mstate.newJe = nJe
        Mstate.oldSl = oSl
        Mstate.newSl = nSl
        Mstate.oldLsj = oLsj
        Mstate.Value = nValue
        Mstate.ZKL = nZk
        Mstate.newLsj = nLsj
        Mstate.Ms = sMs
        Mstate.VipItem = oVipItem
        Mstate.oLyClass = oLyclass

        sReturn = oXsItem.State.Set_MState(Mstate, sMode, Me.XsUse.Para.ShowYhInfo.Value)
        If UCase(sReturn) = "CHG" Then
            Mstate = Nothing
        End If
        Me.SetXsValue(oXsItem)
        Return sReturn
    End Function
    ''' <summary>
    ''' Applies one stored state item to the line's current amount according to its Id, then records
    ''' the old and new values on that item. sFh "+" keeps a positive adjustment; any other sign
    ''' makes a positive adjustment negative. nSr is the percentage, amount or price the item
    ''' carries.
    ''' </summary>
    Private Sub ReSetState(ByVal oItem As XsItemInfo, ByVal oMState As M_SaleStateItem, ByVal sFh As String, ByVal nSr As Decimal, ByVal dIsOnly As Boolean, ByVal sMode As String)
        Dim sReturn As String = "ADD"
        If oMState.Id = XsItemState.DPBFBZK Or oMState.Id = XsItemState.IC_DPBFBZK Or oMState.Id = XsItemState.XJBFBZK Or oMState.Id = XsItemState.VIPZK Then
            Dim nPc As Decimal = 0
            Dim nOld As Decimal = 0
            Dim nNew As Decimal = 0
            Dim nZk As Decimal = 0
            nPc = nSr
            If nPc < 0 Then nPc = 0 - nPc
            nOld = oItem.Xs.xsje.value
            ' A percentage works as a pay-rate. With an old amount of 20 and nPc 90, nZk is 20 ×
            ' 0.1 = 2; without "+" it becomes -2 and the new amount is 18.
            nZk = (nOld * (1 - (nPc / 100)))
            If sFh <> "+" Then
                If nZk > 0 Then
                    ' nZk - nZk - nZk equals -nZk; only positive values are flipped, so a value
                    ' that is already negative stays as it is.
                    nZk = nZk - nZk - nZk
                End If
            End If
            nNew = nOld + nZk
            oItem.Xs.xsje.value = nNew
            sReturn = Me.SetMStateNewValue(oMState, oItem, nOld, nNew, 0, 0, nZk, nPc, 0, 0, dIsOnly, "", sMode, Nothing)
        End If
        ' A fixed-amount adjustment: nSr 5 with a blank sign takes an amount of 20 down to 15.
        If oMState.Id = XsItemState.DPJEZK Then
            Dim nZk As Decimal = 0
            Dim nOld As Decimal = 0
            Dim nNew As Decimal = 0
            nZk = nSr
            If sFh <> "+" Then
                If nZk > 0 Then
                    nZk = nZk - nZk - nZk
                End If
            End If
            nOld = oItem.Xs.xsje.value
            nNew = nOld + nZk
            oItem.Xs.xsje.value = nNew
            sReturn = Me.SetMStateNewValue(oMState, oItem, nOld, nNew, 0, 0, nZk, 0, 0, 0, dIsOnly, "", sMode, Nothing)
        End If
        If oMState.Id = XsItemState.VIPJG Or oMState.Id = XsItemState.VIPLY Then
            Dim nZk As Decimal = 0
            Dim nOld As Decimal = 0
            Dim nNew As Decimal = 0
            nZk = nSr
            If sFh <> "+" Then
                If nZk > 0 Then
                    nZk = nZk - nZk - nZk
                End If
            End If
            nOld = oItem.Xs.xsje.value
            nNew = nOld + nZk
            oItem.Xs.xsje.value = nNew
            sReturn = Me.SetMStateNewValue(oMState, oItem, nOld, nNew, 0, 0, nZk, 0, 0, 0, dIsOnly, "", sMode, Nothing)
        End If
        ' The adjustment is the set price minus the unit price, times the quantity. With unit
        ' price 10, set price 8 and quantity 3, it gives -6, which is added to the old amount and
        ' written to the line.
        If oMState.Id = XsItemState.DPZDJG Then
            Dim nZdjg As Decimal = nSr
            Dim nSl As Decimal = oItem.Xs.xssl.value
            Dim nLsj As Decimal = oItem.Xs.xsdj.value
            Dim nOldJe As Decimal = oItem.Xs.xsje.value
            Dim nZk As Decimal = oItem.Xs.zkje.value
            Dim nNewZkje As Decimal = 0
            nNewZkje = (nZdjg - nLsj) * nSl
            oItem.Xs.xsje.value = nOldJe + nNewZkje
            sReturn = Me.SetMStateNewValue(oMState, oItem, nOldJe, nOldJe + nNewZkje, 0, 0, nNewZkje, 0, nLsj, nZdjg, dIsOnly, "", sMode, Nothing)
        End If
        '单品指定金额
        If oMState.Id = XsItemState.DPZDJE Then
            ' The amount is replaced outright, and Value records the difference from the previous
            ' amount.
            Dim nZdje As Decimal = nSr
            Dim nJine As Decimal = oItem.Xs.xsje.value
            oItem.Xs.xsje.value = nZdje
            sReturn = Me.SetMStateNewValue(oMState, oItem, nJine, nZdje, 0, 0, nZdje - nJine, 0, 0, 0, dIsOnly, "", sMode, Nothing)
        End If
        If oMState.Id = XsItemState.DPZDJECHGXSSL Then
            ' The amount is fixed, and the quantity is recomputed as amount / unit price to four
            ' decimals; for example, 10 / 3 gives 3.3333.
            Dim nZdje As Decimal = Val(Format(nSr, "######0.0000"))
            Dim nLsj As Decimal = oItem.Xs.xsdj.value
            Dim nOldje As Decimal = oItem.Xs.xsje.value
            Dim nOldSl As Decimal = oItem.Xs.xssl.value
            Dim nSl As Decimal = Val(Format(nZdje / nLsj, "########0.0000"))
            oItem.Xs.xsje.value = nZdje
            oItem.Xs.xssl.value = nSl
            sReturn = Me.SetMStateNewValue(oMState, oItem, nOldje, nZdje, nOldSl, nSl, 0, 0, 0, 0, dIsOnly, "", sMode, Nothing)
        End If
        ' Uses the product record's pfj as the unit price and sets the amount to pfj × quantity +
        ' zkje on the line, then records the old and new values on the state item.
        If oMState.Id = XsItemState.DPZDPFJ Then
            Dim nZdjg As Decimal = oItem.Sc0.pfj.value
            Dim nSl As Decimal = oItem.Xs.xssl.value
            Dim nLsj As Decimal = oItem.Xs.xsdj.value
            Dim nOldJe As Decimal = oItem.Xs.xsje.value
            Dim nZk As Decimal = oItem.Xs.zkje.value
            Dim nNewZkje As Decimal = 0
            nNewZkje = (nZdjg * nSl) + nZk
            oItem.Xs.xsdj.value = nZdjg
            oItem.Xs.xsje.value = nNewZkje
            sReturn = Me.SetMStateNewValue(oMState, oItem, nOldJe, nNewZkje, 0, 0, nNewZkje - nOldJe, 0, nLsj, nZdjg, dIsOnly, "", sMode, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Re-runs every stored state item in list order after SetOldTowNow. Each ReSetState call reads
    ''' the amount left by the previous one, so the order of the list decides the result. Items of
    ''' kinds not listed below are skipped.
    ''' </summary>
    Private Sub RebuildMState(ByVal oItem As XsItemInfo, ByVal sMode As String)
        If oItem.State.M_State.Count <= 0 Then Exit Sub
        oItem.SetOldTowNow()
        For Each MState As M_SaleStateItem In oItem.State.M_State
            If MState.Id = XsItemState.DPBFBZK Or MState.Id = XsItemState.IC_DPBFBZK Or MState.Id = XsItemState.XJBFBZK Or MState.Id = XsItemState.VIPZK Then
                Dim sFh As String = ""
                Dim nZk As Decimal = MState.ZKL
                ' A positive stored Value restores the "+" sign, and ZKL is passed back in as the
                ' percentage.
                If MState.Value > 0 Then sFh = "+"
                Me.ReSetState(oItem, MState, sFh, nZk, True, sMode)
                Continue For
            End If
            If MState.Id = XsItemState.DPJEZK Or MState.Id = XsItemState.VIPJG Or MState.Id = XsItemState.VIPLY Then
                Dim nZk As Decimal = MState.Value
                Dim sFh As String = ""
                ' VIPJG and VIPLY are fixed-amount adjustments too. A positive Value is passed with
                ' "+". Otherwise its magnitude is passed with a blank sign, and ReSetState negates it
                ' again: Value -5 becomes 5 here and -5 there.
                If nZk > 0 Then sFh = "+" Else nZk = 0 - nZk
                Me.ReSetState(oItem, MState, sFh, nZk, True, sMode)
                Continue For
            End If
            ' For a set amount, the stored new amount is passed in as the target.
            If MState.Id = XsItemState.DPZDJE Then
                Dim nZk As Decimal = MState.newJe
                Dim sFh As String = ""
                Me.ReSetState(oItem, MState, sFh, nZk, True, sMode)
                Continue For
            End If
            If MState.Id = XsItemState.DPZDJECHGXSSL Then
                Dim nZk As Decimal = MState.newJe
                Dim sFh As String = ""
                Me.ReSetState(oItem, MState, sFh, nZk, True, sMode)
                Continue For
            End If
            ' For a set price, the stored new price is passed in as the target.
            If MState.Id = XsItemState.DPZDJG Then
                Dim nZk As Decimal = MState.newLsj
                Dim sFh As String = ""
                Me.ReSetState(oItem, MState, sFh, nZk, True, sMode)
                Continue For
            End If
            ' These kinds pass newLsj with a blank sign. ReSetState treats DPZDPFJ as a repricing to
            ' pfj; IC_VIPJG has no branch there.
            If MState.Id = XsItemState.DPZDPFJ Or MState.Id = XsItemState.IC_VIPJG Then
                Dim nZk As Decimal = MState.newLsj
                Dim sFh As String = ""
                Me.ReSetState(oItem, MState, sFh, nZk, True, sMode)
                Continue For
            End If
        Next
    End Sub

#Region "全单优惠扣款"
    ''' <summary>
    ''' 全单优惠/扣款
    ''' 固定金额计算
    ''' </summary>
    Public Sub DpJeZk(Optional ByVal sMode As String = "")
        ' Applies a fixed-amount adjustment, typed into XsUse.Text, to the current line or, with
        ' sMode "ALL", to every line. The input is cleared and checked before anything is applied.
        If Me.NoXs() Then Exit Sub
        ' Inputs above maxNumeric are discarded. Empty text passes this check because Val of it is
        ' 0, and is caught just below.
        If Val(Me.XsUse.Text.Trim) > Val(Me.XsUse.Para.maxNumeric.Value) Then
            Me.XsUse.Text = ""
            Me.XsUse.DisplayText = "收款数据大于[" & Me.XsUse.Para.maxNumeric.Value & "]"
            Exit Sub
        End If

        If Me.XsUse.Text.Trim = "" Then
            Me.XsUse.DisplayText = "请输入需要优惠的金额!"
            Me.XsUse.InitRow()
            Exit Sub
        End If
        Dim sVal As String = ""
        sVal = Me.XsUse.Text
        ' The input is cleared before validation, so rejected text does not linger in the entry
        ' field.
        Me.XsUse.Text = ""
        If Not IsNumeric(sVal) Then
            Me.XsUse.DisplayText = "您输入的信息不是有效的数字->" & sVal
            Exit Sub
        End If
        If Val(sVal) = 0 Then
            Me.XsUse.DisplayText = "优惠金额是[0]无效优惠"
            Exit Sub
        End If
        ' The first character of the input is passed as the sign and Val gives the amount; for
        ' example, "-5" passes "-" and -5. "ALL" repeats the same call for each item in XsItems.
        If sMode = "ALL" Then
            For Each Item As XsItemInfo In Me.XsItems
                JsDp(XsItemState.DPJEZK, Mid(sVal, 1, 1), Val(sVal), Item, Nothing, False, Nothing, "CHANGE", False)
            Next
        Else
            JsDp(XsItemState.DPJEZK, Mid(sVal, 1, 1), Val(sVal), NowXs, Nothing, False, Nothing, "CHANGE", False)
        End If

    End Sub

#End Region

End Class
