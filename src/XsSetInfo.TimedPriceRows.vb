Imports ParaInfoClass
Imports seaPosTableInfo
Imports VipTableInfo
Imports DbFactory
Imports IAccSqliteInterFace
Imports MicrocodeShared
Imports smartOneLight
Imports System.Data.SqlClient
Partial Class XsSetInfo
    Implements IDisposable

    ''' <summary>
    ''' Applies one promotion row to a sale line. It first rewrites the cost (jhj), keeping the
    ''' prior cost in fdje and the Sc0 cost in dcje1, then derives a price or amount adjustment and
    ''' hands it to JsDp. It always returns an empty string; its results are left in oXsInfo and in
    ''' the JsDp call.
    ''' </summary>
    Private Function getcstTimeJg_One(dRow As DataRow, oXsInfo As XsItemInfo, dHave_Vip As Boolean) As String
        Dim sost1 As String
        Dim sosVip As String

        Dim sBaseCB As String
        Dim sBaseJE As String
        Dim bCB As Decimal
        Dim bJE As Decimal
        Dim adj_je As Decimal = 0
        Dim bmsg As String = ""

        Dim p1 As String

        sost1 = dRow("ost1").ToString
        sosVip = ""

        sBaseCB = MicrocodeStrIoClass.GetS.CVT(dRow("cbmode").ToString)
        sBaseJE = MicrocodeStrIoClass.GetS.CVT(dRow("jemode").ToString)
        ' The cost modes below use the value read from column CB (bJE), and the selling modes use
        ' the value read from column je (bCB).
        bCB = MicrocodeStrIoClass.GetS.CNT(dRow("je"))
        bJE = MicrocodeStrIoClass.GetS.CNT(dRow("CB"))
        adj_je = 0
        bmsg = ""
        oXsInfo.Xs.zksm.value = ""

        ' FIX sets the cost to the CB value, ADD adds it, and BFB scales the cost by 1+CB; for
        ' example, cost 5 with CB 0.1 under BFB gives 5.5. Any other cbmode leaves the cost
        ' unchanged.
        If sBaseCB = "FIX" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value
            oXsInfo.Xs.jhj.value = bJE
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "固定成本:" & bJE.ToString
        End If

        If sBaseCB = "ADD" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value
            oXsInfo.Xs.jhj.value += bJE
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "增加成本:" & bJE.ToString
        End If

        If sBaseCB = "BFB" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value
            oXsInfo.Xs.jhj.value *= (1 + bJE)
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "百分比成本:" & bJE.ToString
        End If
        bmsg = "成本->" & sBaseCB

        ' Modes starting with J (JIX, JDD, JFB) are line-amount adjustments that go to JsDp
        ' unscaled; all other modes are per-unit price values that are later multiplied by
        ' quantity.
        p1 = Mid(sBaseJE, 1, 1)
        ' FIX yields the difference from lsj: je 8 against lsj 10 gives -2 per unit, and xsdj is
        ' set to 8.
        If sBaseJE = "FIX" Then
            adj_je = bCB - oXsInfo.Xs.lsj.value
            oXsInfo.Xs.dcsm2.value = "*固定售价:" & bCB.ToString
            oXsInfo.Xs.xsdj.value = bCB
        End If

        If sBaseJE = "ADD" Then   '卖价=当前卖价+cb
            adj_je = bCB
            oXsInfo.Xs.xsdj.value += bCB
            oXsInfo.Xs.dcsm2.value = "*加减售价:" & bCB.ToString
        End If
        ' BFB: lsj 10 with je 0.85 gives 8.50, which becomes xsdj; the per-unit value passed on
        ' is its difference from lsj, -1.50.
        If sBaseJE = "BFB" Then
            adj_je = oXsInfo.Xs.lsj.value * bCB
            adj_je = Math.Round(adj_je, 2, MidpointRounding.AwayFromZero)
            oXsInfo.Xs.xsdj.value = adj_je
            oXsInfo.Xs.dcsm2.value = "*百分比售价:" & adj_je.ToString
            adj_je = adj_je - oXsInfo.Xs.lsj.value
        End If

        If sBaseJE = "JIX" Then
            adj_je = bCB
            oXsInfo.Xs.dcsm2.value = "*固定金额:" & bCB.ToString
        End If
        If sBaseJE = "JDD" Then   '卖价=卖价+cb
            adj_je = bCB + oXsInfo.Xs.xsje.value
            oXsInfo.Xs.dcsm2.value = "*加减金额:" & bCB.ToString
        End If
        ' JFB: xsje 100 with je -0.2 gives 80.00 after rounding to two places, with halves rounded
        ' away from zero.
        If sBaseJE = "JFB" Then  '卖价=卖价*（1+cb）
            adj_je = oXsInfo.Xs.xsje.value + oXsInfo.Xs.xsje.value * bCB
            adj_je = Math.Round(adj_je, 2, MidpointRounding.AwayFromZero)
            oXsInfo.Xs.dcsm2.value = "*百分比金额:" & adj_je.ToString
        End If

        If p1 = "J" Then
            bmsg = bmsg & "金额->" & sBaseJE & ":" & bCB.ToString
        Else
            bmsg = bmsg & "价格->" & sBaseJE & ":" & bCB.ToString
        End If

        If sosVip.Trim <> "" Then
            bmsg = bmsg & ":" & sosVip
        End If
        ' A zero result skips JsDp, but the cost and xsdj changes above have already been written
        ' to the line.
        If adj_je = 0 Then
            Return ""
        End If

        If p1 = "J" Then
            JsDp(XsItemState.cstTime_JE, "[" & bmsg & "]", adj_je, oXsInfo, Nothing, False, Nothing, "CHANGE", False)
        Else
            ' Per-unit results are scaled by quantity, so FIX -2 per unit with xssl 3 passes -6.
            adj_je = adj_je * oXsInfo.Xs.xssl.value
            JsDp(XsItemState.cstTime, "[" & bmsg & "]", adj_je, oXsInfo, Nothing, False, Nothing, "CHANGE", False)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Picks a single rule row itself through getcstTimeRows_old and checks the VIP and threshold
    ''' gates. It then applies the same cost and price logic as getcstTimeJg_One.
    ''' </summary>
    Private Function getcstTimeJg_old(oXsInfo As XsItemInfo, dHave_Vip As Boolean) As String
        '1.运算符号-ost1-可以是：够数、够金额
        '2.运算数值-OJE1
        '3.讲折扣记录详细到oxsinfo中
        Dim oSelRow As DataRow
        Dim sDesc As String = ""
        Dim sosVip As String

        Dim sBaseCB As String
        Dim sBaseJE As String
        Dim bCB As Decimal
        Dim bJE As Decimal
        Dim adj_je As Decimal = 0
        Dim bmsg As String = ""

        Dim p1 As String
        If cstTimeTab Is Nothing Then
            Return ""
        End If
        If cstTimeTab.Rows.Count <= 0 Then
            Return ""
        End If
        oSelRow = getcstTimeRows_old(oXsInfo)
        If oSelRow Is Nothing Then
            Return ""
        End If
        sosVip = ""
        ' ost3 holds comma-separated key=value pairs. A rule with VIP=Y (in any case) is skipped
        ' when dHave_Vip is False.
        sosVip = Tools.getPropertyValue_User(oSelRow("ost3").ToString, "VIP", ",", "=", "")
        If UCase(sosVip) = "Y" And dHave_Vip = False Then
            Return ""
        End If
        sDesc = oSelRow("ost1").ToString

        Dim msg As String = ""
        ' ost1 sets a threshold taken from oje1: 够数 requires the quantity to be at least oje1, and
        ' 够金额 requires the line amount to be at least oje1. Val turns a non-numeric oje1 into 0.
        If sDesc = "够数" Then
            If oXsInfo.Xs.xssl.value < Val(oSelRow("oje1").ToString) Then
                Return ""
            End If
            msg = sDesc & "(" & oSelRow("oje1").ToString & ")"
        End If
        If sDesc = "够金额" Then
            If oXsInfo.Xs.xsje.value < Val(oSelRow("oje1").ToString) Then
                Return ""
            End If
            msg = sDesc & "(" & oSelRow("oje1").ToString & ")"
        End If

        sBaseCB = MicrocodeStrIoClass.GetS.CVT(oSelRow("cbmode").ToString)
        sBaseJE = MicrocodeStrIoClass.GetS.CVT(oSelRow("jemode").ToString)
        bCB = MicrocodeStrIoClass.GetS.CNT(oSelRow("je"))
        bJE = MicrocodeStrIoClass.GetS.CNT(oSelRow("CB"))
        adj_je = 0
        bmsg = ""
        oXsInfo.Xs.zksm.value = ""

        If sBaseCB = "FIX" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value
            oXsInfo.Xs.jhj.value = bJE
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "固定成本:" & bJE.ToString
        End If

        If sBaseCB = "ADD" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value
            oXsInfo.Xs.jhj.value += bJE
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "增加成本:" & bJE.ToString
        End If

        If sBaseCB = "BFB" Then
            oXsInfo.Xs.fdje.value = oXsInfo.Xs.jhj.value
            oXsInfo.Xs.jhj.value *= (1 + bJE)
            oXsInfo.Xs.dcje1.value = oXsInfo.Sc0.jhj.value
            oXsInfo.Xs.dcsm1.value = "百分比成本:" & bJE.ToString
        End If
        bmsg = "成本->" & sBaseCB

        p1 = Mid(sBaseJE, 1, 1)
        If sBaseJE = "FIX" Then
            adj_je = bCB - oXsInfo.Xs.lsj.value
            oXsInfo.Xs.dcsm2.value = "*固定售价:" & bCB.ToString
            oXsInfo.Xs.xsdj.value = bCB
        End If

        If sBaseJE = "ADD" Then   '卖价=当前卖价+cb
            adj_je = bCB
            oXsInfo.Xs.xsdj.value += bCB
            oXsInfo.Xs.dcsm2.value = "*加减售价:" & bCB.ToString
        End If
        If sBaseJE = "BFB" Then
            adj_je = oXsInfo.Xs.lsj.value * bCB
            adj_je = Math.Round(adj_je, 2, MidpointRounding.AwayFromZero)
            oXsInfo.Xs.xsdj.value = adj_je
            oXsInfo.Xs.dcsm2.value = "*百分比售价:" & adj_je.ToString
            adj_je = adj_je - oXsInfo.Xs.lsj.value
        End If

        If sBaseJE = "JIX" Then
            adj_je = bCB
            oXsInfo.Xs.dcsm2.value = "*固定金额:" & bCB.ToString
        End If
        If sBaseJE = "JDD" Then   '卖价=卖价+cb
            adj_je = bCB + oXsInfo.Xs.xsje.value
            oXsInfo.Xs.dcsm2.value = "*加减金额:" & bCB.ToString
        End If
        If sBaseJE = "JFB" Then  '卖价=卖价*（1+cb）
            adj_je = oXsInfo.Xs.xsje.value + oXsInfo.Xs.xsje.value * bCB
            adj_je = Math.Round(adj_je, 2, MidpointRounding.AwayFromZero)
            oXsInfo.Xs.dcsm2.value = "*百分比金额:" & adj_je.ToString
        End If

        If p1 = "J" Then
            bmsg = bmsg & "金额->" & sBaseJE & ":" & bCB.ToString
        Else
            bmsg = bmsg & "价格->" & sBaseJE & ":" & bCB.ToString
        End If

        ' The threshold text is appended to the message passed to JsDp.
        If msg.Trim <> "" Then
            bmsg = bmsg & ":" & msg
        End If
        If adj_je = 0 Then
            Return ""
        End If

        If p1 = "J" Then
            JsDp(XsItemState.cstTime_JE, "[" & bmsg & "]", adj_je, oXsInfo, Nothing, False, Nothing, "CHANGE", False)
        Else
            adj_je = adj_je * oXsInfo.Xs.xssl.value
            JsDp(XsItemState.cstTime, "[" & bmsg & "]", adj_je, oXsInfo, Nothing, False, Nothing, "CHANGE", False)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns every rule valid today that passes CheckMx, highest je first, or Nothing when none
    ''' match. Callers must therefore test for Nothing rather than for an empty array.
    ''' </summary>
    Private Function getcstTimeRows(oXsInfo As XsItemInfo) As DataRow()
        Dim sNowDate As String = Microsoft.VisualBasic.Format(Date.Now, "yyyy-MM-dd")
        Dim sWhere As String = ""
        Dim aryDr As DataRow() = Nothing

        ' Dates are compared as yyyy-MM-dd strings, which sort in the same order as the dates
        ' themselves.
        sWhere = "Ny1<=" & GlobalTools.CsV(sNowDate) & " And Ny2>=" & GlobalTools.CsV(sNowDate)
        aryDr = cstTimeTab.Select(sWhere)

        Dim query = From Orow In aryDr Where CheckMx(Orow, oXsInfo) Select Orow Order By Orow("je") Descending
        If query.Count <= 0 Then
            Return Nothing
        End If

        Return query.ToArray
    End Function
    ''' <summary>
    ''' Returns the first matching row in table order, with no sorting, or Nothing when no row
    ''' matches.
    ''' </summary>
    Private Function getcstTimeRows_old(oXsInfo As XsItemInfo) As DataRow
        Dim sNowDate As String = Microsoft.VisualBasic.Format(Date.Now, "yyyy-MM-dd")
        Dim sWhere As String = ""
        Dim aryDr As DataRow() = Nothing

        sWhere = "Ny1<=" & GlobalTools.CsV(sNowDate) & " And Ny2>=" & GlobalTools.CsV(sNowDate)
        aryDr = cstTimeTab.Select(sWhere)

        Dim query = From Orow In aryDr Where CheckMx(Orow, oXsInfo)
        If query.Count <= 0 Then
            Return Nothing
        End If
        Return query(0)
    End Function

    ''' <summary>
    ''' Decides whether a rule applies to the line at this moment. The rule needs a non-blank spno
    ''' column, today within Ny1..Ny2, an allowed store, the current time within t1..t2, a product
    ''' match, and no Lwspno exclusion. The first failing test returns False.
    ''' </summary>
    Private Function CheckMx(oRow As DataRow, oXsInfo As XsItemInfo) As Boolean
        Dim sNowDate As String = Microsoft.VisualBasic.Format(Date.Now, "yyyy-MM-dd")
        Dim sNowTime As String = Microsoft.VisualBasic.Format(TimeOfDay, "HH:mm:ss")
        Dim bKua As Boolean = False

        Dim mdz As String = ""
        Dim lwno1 As String = ""
        Dim sT1 As String = ""
        Dim sT2 As String = ""

        Dim spnomarkbz, LwSpno As String
        spnomarkbz = MicrocodeStrIoClass.GetS.CVT(oRow.Item("spno"))
        LwSpno = MicrocodeStrIoClass.GetS.CVT(oRow.Item("Lwspno"))

        ' Column spno holds the product match value; a blank value means the rule never applies.
        If spnomarkbz.Trim = "" Then
            Return False
        End If

        '2.检查日期和时间
        If sNowDate < oRow.Item("Ny1").ToString Or sNowDate > oRow.Item("Ny2").ToString Then
            Return False
        End If

        mdz = MicrocodeStrIoClass.GetS.CVT(oRow.Item("mdz"))
        lwno1 = MicrocodeStrIoClass.GetS.CVT(oRow.Item("lwno1"))
        ' A "-" in mdz or lwno1 is treated as empty, meaning no restriction.
        If mdz = "-" Then
            mdz = ""
        End If
        If lwno1 = "-" Then
            lwno1 = ""
        End If

        '3.检查适用门店
        If mdz.Trim <> "" And mdz.Trim <> "ALL" And mdz.Trim <> "ALL_" Then
            If CheckStrInList(mdz, oXsInfo.Xs.sc.value, 4) = False Then
                Return False
            End If
        End If
        '4.检查适用类别
        If lwno1.Trim = "ALL" Then
            Return False
        End If

        If lwno1.Trim <> "" Then
            If CheckStrInList(lwno1, oXsInfo.Xs.sc.value, 4) Then
                Return False
            End If
        End If

        sT1 = MicrocodeStrIoClass.GetS.CVT(oRow.Item("t1"))
        sT2 = MicrocodeStrIoClass.GetS.CVT(oRow.Item("t2"))
        ' A t2 earlier than t1 means the window crosses midnight. With t1 22:00:00 and t2
        ' 02:00:00, 23:30:00 and 01:00:00 pass while 12:00:00 fails. Times are compared as
        ' zero-padded HH:mm:ss strings.
        If sT2 < sT1 Then
            bKua = True
        End If
        If bKua = True Then
            If sNowTime >= sT1 And sNowTime <= "24:00:00" Or sNowTime >= "00:00:00" And sNowTime <= sT2 Then
            Else
                Return False
            End If
        Else
            If sNowTime >= sT1 And sNowTime <= sT2 Then
            Else
                Return False
            End If
        End If

        Dim spnomarkValue As String = ""
        spnomarkValue = MicrocodeStrIoClass.GetS.CVT(oRow.Item("spnomarkbz"))

        Dim bFund As Boolean = False
        ' Column spnomarkbz supplies the match mode, and column spno supplies the value.
        bFund = CheckMarketBzMode(spnomarkValue, spnomarkbz, oXsInfo)
        If bFund = False Then
            Return False
        End If
        ' A product that matches any Lwspno entry is rejected even though it matched above.
        bFund = isLwSpno(LwSpno, oXsInfo)
        If bFund = True Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Lwspno is a |-separated list of mode:value entries, and each non-blank entry is expected to
    ''' contain a colon. Returns True when any entry matches the line through CheckMarketBzMode; a
    ''' blank or "-" list means no exclusions.
    ''' </summary>
    Private Function isLwSpno(sLwSpno As String, oXsInfo As XsItemInfo) As Boolean
        If sLwSpno.Trim = "" Then
            Return False
        End If
        If sLwSpno.Trim = "-" Then
            Return False
        End If

        Dim arrSpno As String() = sLwSpno.Split("|")
        Dim bMarkBz As String = ""
        Dim bValue As String = ""
        Dim bFund As Boolean = False
        For Each vSpno As String In arrSpno
            If vSpno.Trim <> "" Then
                bMarkBz = vSpno.Split(":")(0)
                bValue = vSpno.Split(":")(1)
                bFund = CheckMarketBzMode(bMarkBz, bValue, oXsInfo)
                If bFund = True Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Tests the line's product against one mode and value. Mode names are compared
    ''' case-insensitively, and unknown modes or blank values return False.
    ''' </summary>
    Private Function CheckMarketBzMode(sMarkBz As String, sValue As String, oXsInfo As XsItemInfo) As Boolean
        If sValue = "" Then
            Return False
        End If
        ' FLNO: the result comes from StringHelper.check_in_Zsp applied to the value and the
        ' product's flno from Sc0.
        If UCase(sMarkBz) = "FLNO" Then
            Dim sl As Integer
            sl = Len(sValue)
            Dim sFlno As String
            Dim sFLSpno As String
            sFlno = MicrocodeStrIoClass.GetS.CVT(oXsInfo.Sc0.flno.value)
            sFLSpno = Mid(sFlno, 1, sl)
            Dim bb As Boolean = StringHelper.check_in_Zsp(sValue, sFlno)
            Return bb
        End If
        ' GZ checks the product's gz code against a comma-separated value list.
        If UCase(sMarkBz) = "GZ" Then
            Dim sGz As String
            sGz = MicrocodeStrIoClass.GetS.CVT(oXsInfo.Sc0.gz.value)
            Dim bBz As Boolean = StringHelper.InList(sValue, sGz, ",")
            Return bBz
        End If

        ' MRCS checks the product's mrcs code the same way as GZ.
        If UCase(sMarkBz) = "MRCS" Then
            Dim sMrcs As String
            sMrcs = MicrocodeStrIoClass.GetS.CVT(oXsInfo.Sc0.mrcs.value)
            Dim bbz As Boolean = StringHelper.InList(sValue, sMrcs, ",")
            Return bbz
        End If


        ' SPNO: "-" or ALL matches every product. Otherwise the line's spno is checked against the
        ' list with P_spnoLen, and no match falls through to False.
        If UCase(sMarkBz) = "SPNO" Then
            Dim ssp As String
            ssp = MicrocodeStrIoClass.GetS.CVT(oXsInfo.Sc0.spno.value)
            If sValue = "-" Or sValue = "" Or sValue = "ALL" Then
                Return True
            End If
            Dim bbz As Boolean = CheckStrInList(sValue, oXsInfo.Xs.spno.value, P_spnoLen)
            If bbz = True Then
                Return True
            End If
        End If


        ' SPGROUP: the value is a comma-separated list of group ids. The product matches when
        ' spCxGroupTab has a row with that parentid and the product's spno. Single quotes are
        ' doubled so they stay literal inside the Select filter.
        If UCase(sMarkBz) = "SPGROUP" Then
            If spCxGroupTab Is Nothing Then
                Return False
            End If
            Dim ssp As String
            ssp = MicrocodeStrIoClass.GetS.CVT(oXsInfo.Sc0.spno.value)
            Dim bbzs As String() = sValue.Split(",")
            For Each sCx As String In bbzs
                If sCx.Trim <> "" Then
                    Dim rArys As DataRow() = spCxGroupTab.Select("parentid='" & sCx.Replace("'", "''") & "' and spno='" & ssp.Replace("'", "''") & "'")
                    If rArys.Count > 0 Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function
End Class
