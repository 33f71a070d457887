Imports seaAccessClass
Imports smartOneLight
Imports ICCard_APP
Imports MicrocodeShared
Imports System.Xml
Imports System.IO

Partial Public Class XsSetInfo
    Implements IDisposable


    '数据库访问对象

    '辅助行
    '添加销售商品事件

    '设置获取平台值
    '?zs仅作展示用，不能放入秤,;lyclass是留样单信息,osetValue是设定的外部称提供的品种重量值

    Function AddSp(Optional ByVal sXsBz As String = "销售", Optional ByVal dCanCx As Boolean = True, Optional ByVal isZs As Boolean = False _
                       , Optional oLyclass As LyClass = Nothing, Optional osetValue As DZCdata = Nothing, Optional dIsCheckGlobal As Boolean = True _
                       , Optional ByVal dSay As Boolean = True) As String
        ' Results are status strings: "OK" on success, otherwise one of ERR_NOTHING, ERR_GX,
        ' ERR_INPUT, ERR_GETSP, ERR_NOSALE, ERR_NOACLAS or ERR_SALE, so callers must compare the
        ' text.
        If XsUse Is Nothing Then Return "ERR_NOTHING"
        ' The read-only zipped SQLite mode is set before the existence check so the check looks at
        ' the same database the lookup will open.
        Acc.SetMode(seaAccessClass.IAccSqliteInterFace.E_SetMode._READ_ONLY_ZIP_SQLITE)


        '先检查数据库是否有更新了
        If Not Acc.CheckDbisExists() Then
            XsUse.DisplayText = "等待更新:" & Acc.Path & "\" & Acc.DbName
            XsUse.InitRow()
            Return "ERR_GX"
        End If

        ' Holds the supplier prefix taken from input such as "P:12345"; a value of "P" later
        ' forces the weighed-goods check.
        Dim gys As String = "" '处理供应商

        Dim getText As String
        ' With a sample record the code comes from its spno and the typed text is ignored; without
        ' one the typed text must not be blank.
        If oLyclass Is Nothing Then
            If XsUse.Text.Trim = "" Then
                XsUse.DisplayText = "请输入商品编号或条码!"
                Return "ERR_INPUT"
            End If
            getText = XsUse.Text
        Else
            If oLyclass.spno.Trim = "" Then
                XsUse.DisplayText = "请输入商品编号或条码!"
                Return "ERR_INPUT"
            End If
            getText = oLyclass.spno
        End If

        '如果是冒号着
        If getText.Split(":").Length > 1 Then
            gys = getText.Split(":")(0) '处理供应商
            getText = getText.Split(":")(1)
            ' When the platform setting is "不启用", the prefix is discarded but the code after the
            ' colon is still used.
            If XsUse.Para.platform.Value = "不启用" Then gys = ""
        Else
            gys = ""
        End If

        ' The entry text is cleared before the lookup, so a failed scan does not leave the old
        ' code in the input row.
        XsUse.Text = ""

        Dim DxJe As Decimal = 0
        '卖场金额
        Dim MallJe As Decimal = 0

        Dim S As GetSpClass = Nothing
        Dim diyMsg As String = ""
        Try
            ' The connection is opened only for the lookup; the Finally block closes it again on
            ' every exit path, including when GetSp throws.
            Acc.SetMode(IAccSqliteInterFace.E_SetMode._READ_ONLY_ZIP_SQLITE)
            Acc.Open()

            S = Me.GetSp(getText)

            Acc.Close()

            ' Nothing means no product matched the code.
            If S Is Nothing Then
                Say("扫描错误!请重新扫描商品", 1)
                Return "ERR_GETSP"
            End If
            '判断是否是销售，
            If sXsBz = "销售" Then
                If CheckSp(S.dRow) = False Then
                    S = Nothing
                    Say("扫描没有成功!请重新扫描商品", 1)
                    Return "ERR_NOSALE"
                End If
            End If


            '检测结束，可以开始赋值了,不记录到日志(先ADD入join后再向日志记录)
            BeginChange("NOCHANGE")

            Dim oMainSpxx As New seaPosTableInfo.sc0Info

            Dim oXs As New seaPosTableInfo.xsInfo

            Dim itemInfo As New XsItemInfo
            '这是条码秤的情况下，通过输入账号获取的重量，
            If S.TmC = False Then
                '金额优惠处理
                If S.nDySl <> 0 Then
                    ' The discount is scaled by the entered count before the count is turned into
                    ' units. For example, Xssl 2, nDySl 6 and nYh 1.5 become nYh 3 and Xssl 12.
                    S.nYh *= XsUse.Xssl
                    XsUse.Xssl = XsUse.Xssl * S.nDySl
                End If
            Else
                ' For barcode-scale items the quantity always comes from the barcode, and any
                ' typed quantity is replaced.
                XsUse.Xssl = S.nXssl
            End If


            '提前检测称重状态，如果时是称重，但没有称重数据，就不给销售
            '确定该商品是称重
            If (S.getSpSx = "P" Or gys = "P" Or S.is_SanHuo()) And S.TmC = False Then '有时在首次称重外部获取数据的情况下，可能在销售门类是单品的情况下，添加了称重的商品,要特别辨别最后一种情况

                '要求该配置已经选择了称重外部读取才可
                If XsUse.Para.platform.Value <> "不启用" Then
                    ' The weight source is asked only when the caller passed no value. When the
                    ' platform setting is "不启用", a weighed item goes ahead with the typed quantity
                    ' and no weight.
                    If osetValue Is Nothing And (getPlatBySpxx IsNot Nothing) Then
                        osetValue = getPlatBySpxx(S.dRow)
                    End If
                    If osetValue Is Nothing Then
                        XsUse.DisplayText = "没有得到称重数据."
                        Return "ERR_NOACLAS"
                    End If


                End If

            End If


            '执行重量赋值，只有称重项目才有mrsl
            If osetValue IsNot Nothing Then
                ' A supplied weight replaces the quantity for any product, not only for weighed
                ' ones.
                XsUse.Xssl = osetValue.nSl
            End If
            '——————————————————————————————————————————————
            RowConvertToSc0Info(oMainSpxx, S.dRow)

            ' SetXsInfo receives the quantity after the unit, barcode and weight adjustments
            ' above.
            SetXsInfo(sXsBz, oXs, oMainSpxx, S, osetValue)

            ' Kept on the item so that changing the price in VIP mode can call back into
            ' GetValues.
            itemInfo.D_GetValues = AddressOf GetValues '设置了一个委托，在vip模式修改单价的时候，会调用

            If S.TmC Then
                oXs.xsje.value = S.nXsje
            End If
            If osetValue IsNot Nothing Then
                ' An nJe of -1 means the scale gave no amount, so xsje is left as it is.
                If osetValue.nJe <> -1 Then
                    oXs.xsje.value = osetValue.nJe
                End If
            End If
            '常见做法是，1打印时是微小面值进行打印，
            '2和3是电子称打印品牌+品名  存储Longmc到数据库收银明细表 把一个物品长的 品牌 品名 面值 全部记录
            '——————————————————
            If S.Tmz Then
                ' Mid is 1-based. A 30-character name gives a long name of its first 23 characters
                ' plus "(*)" (26 in all) and a short name of its first 8 characters; a blank
                ' tmz_mc keeps the product's own names.
                If S.tmz_mc.Trim <> "" Then
                    oXs.longmc.value = Mid(S.tmz_mc, 1, 23) + "(*)" '长品名
                    oXs.mc.value = Mid(S.tmz_mc, 1, 8)
                End If
                If S.tmz_spgg.Trim <> "" Then
                    oXs.spgg.value = S.tmz_spgg
                End If
                If S.tmz_dw.Trim <> "" Then
                    oXs.dw.value = S.tmz_dw
                End If
            End If
            '——————————————————
            itemInfo.Sc0 = oMainSpxx
            itemInfo.Xs = oXs
            ' Marks the item as shown only, as the comment on AddSp describes.
            itemInfo._isZs = isZs

            itemInfo.NowLyclass = oLyclass


            ' Shows the long name, the quantity in brackets, then the specification.
            XsUse.DisplayText = "销售:" + itemInfo.Xs.longmc.value + "(" + itemInfo.Xs.xssl.value.ToString + ")" + itemInfo.Xs.spgg.value.ToString


            '设置旧销售值
            itemInfo.SetOldXsData()


            ' The sample's display name is taken from the product record.
            If oLyclass IsNot Nothing Then
                oLyclass.mc = itemInfo.Sc0.longmc.value
                If oLyclass.isHaveSon = "Y" Then
                    ' The handler is removed before it is added so that it is never attached twice
                    ' to the same item.
                    RemoveHandler itemInfo.ChangeToOtherSp, AddressOf ChangeToOtherSp
                    AddHandler itemInfo.ChangeToOtherSp, AddressOf ChangeToOtherSp
                End If
            End If


            '先清空主信息
            oMainSpxx = Nothing
            '把数据加入集合
            XsItems.Add(itemInfo)

            ' Raised before any discount lines are applied, so handlers see the item at its base
            ' amount.
            RaiseEvent XsItemAdded(itemInfo)
            If S.Tmz Then
                If S.nYh <> 0 Then
                    Dim cc1 As String = "-"
                    ' The sign follows nYh: a positive value gives "+" and zero or less gives "-";
                    ' the value itself is passed unchanged. For a non-scale item it was already
                    ' multiplied by the entered count above.
                    If S.nYh > 0 Then cc1 = "+"
                    JsDp(XsItemState.TmzYh, cc1, S.nYh, itemInfo, Nothing, False, Nothing, "CHANGE", False)
                End If

            End If


            If S.TmC Then
                If S.nYh <> 0 Then
                    Dim cc1 As String = "-"
                    If S.nYh > 0 Then cc1 = "+"
                    ' Scale discounts were not scaled by count, because that step only runs when
                    ' TmC is false.
                    JsDp(XsItemState.条码秤优惠, cc1, S.nYh, itemInfo, Nothing, False, Nothing, "CHANGE", False)
                End If

            End If

            ' A failure while refreshing timed-out prices is logged and shown, but the item stays
            ' added and processing continues.
            Try
                '启用超时检测，如果超时了，就重新从数据库获取信息，如果有改价，把那个价位变更为0元价
                getCstTImeJg_Supper_Ver(itemInfo, have_vip)
            Catch ex As Exception
                WriteError(ex, "")
                Tools.ShowErr(ex, "")
            End Try

            '引发进行累加的联合促销,目前没有设置金额累加
            If dCanCx Then
                ' Uses XsUse.Xssl after the unit and weight adjustments, so a 6-unit pack entered
                ' twice counts as 12.
                _Critical.AddItem(XsUse.Para.Scno.Value, itemInfo.Xs.spno.value, XsUse.Xssl, UseTable, have_vip)
            End If

            If XsUse.VipMode Then
                ' VIP pricing is started only for items that do not come from a sample record.
                If oLyclass Is Nothing Then
                    StartSpVip(itemInfo)
                End If
            End If

            '如果启用了IC卡售电
            If Xs_IC_Card IsNot Nothing Then
                StartICSale(itemInfo)
            End If

            If oLyclass IsNot Nothing Then
                ' Sample-record items get their sample state set after promotions, VIP and card
                ' handling.
                MakeLyState(itemInfo, oLyclass)
            End If

            EndChange("CHANGE")

            ' Set after EndChange, so steps inside the change bracket cannot read this flag for
            ' this item.
            itemInfo.isCanCx = dCanCx


            If Me.meVer = AppVer.Self_Sale Then
                ' Self-service checkouts always run the global check.
                dIsCheckGlobal = True
            End If

            '如果要检查全局销售模块
            If dIsCheckGlobal Then
                '全局检测
                _GlobalSale.CheckShowGlobal(itemInfo, have_vip)
            End If

            S = Nothing
            ' Resets the entry row for the next scan, both here and on the error path.
            XsUse.InitRow()
            If dSay Then
                ' Reports the number of item kinds and the sale total after this item.
                Say("(" + get_XsItem_3Pay_Items_Count.ToString + "种商品,合计:" + Hjje(HjMode.XS).ToString + "元", 1)
            End If
            Return "OK"

        Catch ex As Exception
            ' Any exception becomes ERR_SALE. If it happens after XsItems.Add, the item stays in
            ' the list.
            WriteError(ex, "")
            XsUse.DisplayText = ex.Message
            XsUse.InitRow()
            Return "ERR_SALE"
        Finally
            ' Finally also runs after the Return statements inside Try, so Close is called again
            ' even after the lookup's own Close.
            Acc.Close()
        End Try


    End Function

    ''' <summary>
    ''' Copies every product column into the sc0Info as text. DBNull becomes an empty string through
    ''' ToString, and a column missing from the row's table makes the indexer throw, which AddSp
    ''' turns into ERR_SALE.
    ''' </summary>
    Private Sub RowConvertToSc0Info(oPpxx As seaPosTableInfo.sc0Info, dRow As DataRow)
        oPpxx.no1.value = dRow("no1").ToString
        oPpxx.spno.value = dRow("SPNO").ToString
        oPpxx.dm.value = dRow("DM").ToString
        oPpxx.flno.value = dRow("FLNO").ToString
        oPpxx.flno2.value = dRow("Flno2").ToString
        oPpxx.mc.value = dRow("MC").ToString
        oPpxx.longmc.value = dRow("LongMc").ToString
        oPpxx.spgg.value = dRow("SPGG").ToString
        oPpxx.dw.value = dRow("DW").ToString
        ' The price fields (cost, retail, member, delivery and others) are stored as text; CheckSp
        ' reads its prices from the row, not from these fields.
        oPpxx.jhj.value = dRow("JHJ").ToString
        oPpxx.dxj.value = dRow("DXJ").ToString
        oPpxx.pfj.value = dRow("PFJ").ToString
        oPpxx.lsj.value = dRow("LSJ").ToString
        oPpxx.hyj.value = dRow("HYJ").ToString
        oPpxx.hcj.value = dRow("HCJ").ToString
        oPpxx.psj.value = dRow("PSJ").ToString
        oPpxx.js.value = dRow("JS").ToString
        oPpxx.bzdw.value = dRow("BZDW").ToString
        oPpxx.bzq.value = dRow("BZQ").ToString
        oPpxx.mrcs.value = dRow("Mrcs").ToString
        oPpxx.jjldq.value = dRow("JJLdq").ToString
        oPpxx.mlldq.value = dRow("MLLdq").ToString
        oPpxx.jjlpj.value = dRow("JJLpj").ToString
        oPpxx.mllpj.value = dRow("MLLpj").ToString
        oPpxx.jjltb.value = dRow("JJLtb").ToString
        oPpxx.mlltb.value = dRow("MLLtb").ToString
        oPpxx.bz.value = dRow("BZ").ToString
        oPpxx.maxkc.value = dRow("MAXKC").ToString
        oPpxx.minkc.value = dRow("MINKC").ToString
        oPpxx.maxdssl.value = dRow("MaxDssl").ToString
        oPpxx.mindssl.value = dRow("MinDssl").ToString
        oPpxx.maxkcsl.value = dRow("MaxKcsl").ToString
        oPpxx.minkcsl.value = dRow("MinKcsl").ToString
        oPpxx.sl.value = dRow("SL").ToString
        oPpxx.kcsl.value = dRow("KCSL").ToString
        oPpxx.dssl.value = dRow("DSSL").ToString
        oPpxx.jxsl.value = dRow("JXSL").ToString
        oPpxx.kcjx.value = dRow("KCJX").ToString
        oPpxx.bf.value = dRow("BF").ToString
        oPpxx.sl1.value = dRow("SL1").ToString
        oPpxx.dj1.value = dRow("DJ1").ToString
        oPpxx.sl2.value = dRow("SL2").ToString
        oPpxx.dj2.value = dRow("DJ2").ToString
        oPpxx.sl3.value = dRow("SL3").ToString
        oPpxx.dj3.value = dRow("DJ3").ToString
        oPpxx.jxxs.value = dRow("JXXS").ToString
        oPpxx.jxth.value = dRow("JXTH").ToString
        oPpxx.thzs.value = dRow("THZS").ToString
        oPpxx.lcid.value = dRow("Lcid").ToString
        oPpxx.bmid.value = dRow("Bmid").ToString
        oPpxx.gz.value = dRow("GZ").ToString
        oPpxx.pjjhj.value = dRow("PJJHJ").ToString
        oPpxx.tbcb.value = dRow("Tbcb").ToString
        oPpxx.maxjhj.value = dRow("Maxjhj").ToString
        oPpxx.minjhj.value = dRow("Minjhj").ToString
        oPpxx.maxlsj.value = dRow("MaxLsj").ToString
        oPpxx.minlsj.value = dRow("MinLsj").ToString
        oPpxx.maxhyj.value = dRow("Maxhyj").ToString
        oPpxx.minhyj.value = dRow("Minhyj").ToString
        oPpxx.firstxs.value = dRow("FirstXs").ToString
        oPpxx.prevxs.value = dRow("PrevXs").ToString
        oPpxx.lastxs.value = dRow("LastXs").ToString
        oPpxx.firstjh.value = dRow("FirstJh").ToString
        oPpxx.prevjh.value = dRow("PrevJh").ToString
        oPpxx.lastjh.value = dRow("LastJh").ToString
        oPpxx.spzbj.value = dRow("Spzbj").ToString
        oPpxx.spsx.value = dRow("Spsx").ToString
        oPpxx.ifly.value = dRow("Ifly").ToString
        oPpxx.iftj.value = dRow("Iftj").ToString
        oPpxx.ifth.value = dRow("Ifth").ToString
        oPpxx.ifcx.value = dRow("Ifcx").ToString
        oPpxx.ifhzxs.value = dRow("Ifhzxs").ToString
        oPpxx.ifkd.value = dRow("Ifkd").ToString
        oPpxx.kdl.value = dRow("Kdl").ToString
        oPpxx.ifdcdz.value = dRow("Ifdcdz").ToString
        oPpxx.ifjczk.value = dRow("Ifjczk").ToString
        oPpxx.zkc.value = dRow("Zkc").ToString
        oPpxx.ifxs.value = dRow("Ifxs").ToString
        oPpxx.ifzy.value = dRow("Ifzy").ToString
        oPpxx.ifsx.value = dRow("Ifsx").ToString
        oPpxx.ifzz.value = dRow("Ifzz").ToString
        oPpxx.ifyc.value = dRow("Ifyc").ToString
        oPpxx.ifxjkxs.value = dRow("Ifxjkxs").ToString
        oPpxx.ifjf.value = dRow("Ifjf").ToString
        oPpxx.ifcxjf.value = dRow("Ifcxjf").ToString
        oPpxx.ifdb.value = dRow("Ifdb").ToString
        oPpxx.bz1.value = dRow("Bz1").ToString
        oPpxx.je1.value = dRow("Je1").ToString
        oPpxx.bz2.value = dRow("Bz2").ToString
        oPpxx.je2.value = dRow("Je2").ToString
        oPpxx.ifdbcx.value = dRow("Ifdbcx").ToString
        oPpxx.ifjjcx.value = dRow("Ifjjcx").ToString
        oPpxx.bzbz1.value = dRow("Bzbz1").ToString
        oPpxx.bzbz2.value = dRow("Bzbz2").ToString
        oPpxx.ifdjw.value = dRow("Ifdjw").ToString
        oPpxx.onlyid.value = dRow("OnlyId").ToString
        oPpxx.ifdel.value = dRow("IFDEL").ToString
        oPpxx.ifdz.value = dRow("ifdz").ToString
        oPpxx.zkccb.value = dRow("zkccb").ToString
        oPpxx.ifzs.value = dRow("ifzs").ToString
        oPpxx.ifglkc.value = dRow("ifglkc").ToString
        oPpxx.ifdsljj.value = dRow("ifdsljj").ToString
        oPpxx.ifjexs.value = dRow("ifjexs").ToString
        oPpxx.ifzdje.value = dRow("ifzdje").ToString
        oPpxx.ifzdjg.value = dRow("ifzdjg").ToString
        oPpxx.cd.value = dRow("cd").ToString
        oPpxx.pp.value = dRow("pp").ToString
        oPpxx.fdl.value = dRow("fdl").ToString
        oPpxx.fdje.value = dRow("fdje").ToString
        oPpxx.tcl.value = dRow("tcl").ToString
        oPpxx.ifycl.value = dRow("ifycl").ToString
        oPpxx.iftt.value = dRow("IfTt").ToString
        oPpxx.chgmode.value = dRow("ChgMode").ToString
        oPpxx.chgtime.value = dRow("ChgTime").ToString
        oPpxx.chgdate.value = dRow("ChgDate").ToString
    End Sub

    ''' <summary>
    ''' Builds one assignment line per column in the row's table. For example, a column SPNO yields
    ''' oPpxx.SPNO.value = dRow("SPNO"). The text stays in the local str.
    ''' </summary>
    Private Sub ConvertSpxxFromDrow(oSpxx As seaPosTableInfo.sc0Info, dRow As DataRow)
        Dim str As String = ""
        Dim rowstr As String = ""
        For Each col As DataColumn In dRow.Table.Columns
            rowstr = "oPpxx." & col.ColumnName & ".value = dRow(""" & col.ColumnName & """)"

            str += rowstr & vbCrLf
        Next
    End Sub

    '搜索商品信息
    Private Function CheckSp(dRow As DataRow) As Boolean

        ' The rules are checked in a fixed order: sale ban, zero price, below or equal to cost,
        ' below or equal to delivery price, then margin. The first failure sets the message and
        ' ends the check.
        If (MicrocodeStrIoClass.GetS.CVT(dRow("ifxs"))) = "N" Then
            XsUse.DisplayText = ("此商品已经禁止销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno"))) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc"))
            RaiseEvent ShowMust("此商品已经禁止销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc")))
            Return False
        End If

        Dim lsj As Decimal = MicrocodeStrIoClass.GetS.CNT(dRow("lsj"))
        Dim jhj As Decimal = MicrocodeStrIoClass.GetS.CNT(dRow("jhj"))
        Dim psj As Decimal = MicrocodeStrIoClass.GetS.CNT(dRow("psj"))

        '检测零售价不能等于0
        If XsUse.Para.zeroSale.Value = "Y" Then
            If lsj = 0 Then
                XsUse.DisplayText = "此商品的零售价是【0】不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc"))
                RaiseEvent ShowMust("此商品的零售价是【0】不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc")))
                Return False
            End If

        End If


        If XsUse.Para.xyJhjSale.Value = "Y" Then
            ' For example, lsj 5 and jhj 6 is refused; an equal price is refused only by the next
            ' rule.
            If lsj < jhj Then
                XsUse.DisplayText = "此商品的零售价【小于】进货价不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc"))
                RaiseEvent ShowMust("此商品的零售价【小于】进货价不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc")))
                Return False
            End If
        End If


        If XsUse.Para.dyJhjSale.Value = "Y" Then
            ' With both cost settings on, any retail price at or below cost is refused.
            If lsj = jhj Then
                XsUse.DisplayText = "此商品的零售价【等于】进货价不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc"))
                RaiseEvent ShowMust("此商品的零售价【等于】进货价不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc")))
                Return False
            End If
        End If



        If XsUse.Para.xyPsjSale.Value = "Y" Then
            ' Uses the same pattern as the cost rules, but against the delivery price psj.
            If lsj < psj Then
                XsUse.DisplayText = "此商品的零售价【小于】配送价不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc"))
                RaiseEvent ShowMust(XsUse.DisplayText)
                Return False
            End If
        End If

        If XsUse.Para.dyPsjSale.Value = "Y" Then
            If lsj = psj Then
                XsUse.DisplayText = "此商品的零售价【等于】配送价不允许销售!" + MicrocodeStrIoClass.GetS.CVT(dRow("spno")) + " " + MicrocodeStrIoClass.GetS.CVT(dRow("longmc"))
                RaiseEvent ShowMust(XsUse.DisplayText)
                Return False
            End If
        End If


        ' Values here go through Val, not CNT. MLLdq is narrowed to Integer on the call, so Val
        ' "2.5" becomes 2 (VB rounds halves to even). Unlike the other rules, this failure raises
        ' ShowMust but leaves DisplayText unchanged.
        If Not checkMlOk(dRow("ifjczk").ToString, Val(dRow("jhj").ToString), Val(dRow("lsj").ToString), Val(dRow("MLLdq").ToString)) Then
            RaiseEvent ShowMust("毛利检测!此商品的毛利太低,系统禁止销售")
            Return False
        End If

        Return True


    End Function

    '检查毛利是是否允许销售，False 禁止销售
    Public Function checkMlOk(Ifjczk As String, njhj As Decimal, nXsdj As Decimal, nCe As Integer) As Boolean
        ' Lite mode never blocks on margin.
        If Me.XsUse.Para.isLite Then Return True
        ' The margin rule applies only to products whose Ifjczk is "Y".
        If Ifjczk <> "Y" Then Return True
        ' The check compares the absolute margin, price minus cost, with nCe. For example, cost 8,
        ' price 10 and nCe 3 gives 2 < 3, so the sale is refused; a margin equal to nCe is
        ' allowed.
        If (nXsdj - njhj) < nCe Then
            Return False
        End If
        Return True

    End Function

End Class
