Imports ICCard_APP

Imports IxdeTro.IxdeTroTools
Imports smartOneLight.Tools
Imports IxdeTro.Me_ActionCh.EnumProc
Imports seaPosTableInfo
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports VipTableInfo
Imports seaPosTableInfo.MyTools

Partial Public Class XsSetInfo
    Implements IDisposable

    ''' <summary>
    ''' Builds a slip for a failed card operation. sErrorMode "ERR" picks the card-read-error
    ''' header, and any other value picks the no-card-or-cancelled header. The after-value is
    ''' printed as unconfirmed, so staff re-query with F11.
    ''' </summary>
    Private Sub PrintSubError(ByVal sOnlyid As String, ByVal nFQ As Decimal, ByVal nF As Decimal, ByVal sErrorMode As String, ByVal sShow As String)
        Dim Str As String = ""

        Str += "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" + vbCrLf
        Str += "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" + vbCrLf
        Str += "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" + vbCrLf
        If sErrorMode = "ERR" Then
            Str += "【IC卡读卡出错】! " & vbCrLf
        Else
            Str += "【长时间没有检测到卡,或用户取消】! " & vbCrLf
        End If
        ' The loop runs 0 To 5 inclusive, so sShow appears on six lines to make the message stand
        ' out.
        For i = 0 To 5
            Str += sShow + vbCrLf
        Next
        Str += "IC卡【兑换失败!】! " & vbCrLf

        Str += "【服务器 已经记录充值】" + vbCrLf
        Str += "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" + vbCrLf
        Str += "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" + vbCrLf
        Str += "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" + vbCrLf

        Str += "===========================" & vbCrLf
        Str += "打印时间:" & DateTime.Now.ToString & vbCrLf
        Str += "             查询码             " & vbCrLf
        Str += "----------------------------------------------" & vbCrLf
        Str += "   " + sOnlyid & vbCrLf
        Str += "===========================" & vbCrLf
        Str += "  门店:" & XsUse.Sc & vbCrLf
        Str += "收款机:" & XsUse.Jqh & vbCrLf
        Str += "收款员:" & XsUse.Sky & vbCrLf
        Str += "===========================" + vbCrLf
        ' The pattern always gives at least one integer digit and two decimals, so 5 prints as
        ' "5.00" and 0.5 as "0.50".
        Str += "充值前金额:" + Format(nFQ, "########0.00") + vbCrLf
        Str += "本次充值额:" + Format(nF, "########0.00") + vbCrLf
        Str += "充值后金额:" + "因为兑换发生错误因此无法确认" + vbCrLf
        Str += "请再按F11进行查询" + vbCrLf
        Str += "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" + vbCrLf
        ' When isPrint is False the slip is built but never output.
        If XsUse.isPrint = True Then
            Me.EscPrint.PrintData.printString(Str)
        End If
    End Sub

    ''' <summary>
    ''' Redeems points in a fixed order: confirm the same card is on the reader, deduct from the
    ''' card, then send the compressed table to the server. If the server reply is not "OK", or the
    ''' call throws, after the card deduction succeeded, the card is re-credited with the negated
    ''' amounts. The amounts written come from dTab; nVfq, nUse and nVfh only feed the receipt. The
    ''' result is "OK" or a message string.
    ''' </summary>
    Public Function VipSubJfdh_IC(ByVal oIc As ICCard_APP.ICProperty, ByVal nVfq As Decimal, ByVal nUse As Decimal, ByVal nVfh As Decimal, ByVal dTab As DataTable) As String
        ' A missing table is rejected before any card or server traffic.
        If dTab Is Nothing Then
            Return "Err:积分兑换数据集是空白"
        End If
        Dim nUsejf As Decimal = New Decimal()
        Dim nUsesl As Decimal = New Decimal()
        Dim ocl As GetWcfDataSet.AccWcfData = Nothing
        Dim bSubOk As Boolean = False
        Try
            ' This False call is paired with the True call in Finally, so the pair runs on every
            ' exit, including early returns.
            RaiseEvent ShowVipForm("兑换", "提交会员兑换请求...(23秒后超时.)", "", False)


            ' usejf is summed over every row, and usesl only over rows whose spno equals the
            ' marker value. Example: marker row usesl 2, usejf 100, plus another row usesl 3,
            ' usejf 50 gives nUsesl 2 and nUsejf 150. Val turns blank or non-numeric text into 0.
            For Each G As DataRow In dTab.Rows
                If G("spno") = "________" Then
                    nUsesl += Val(G("usesl").ToString)
                End If
                nUsejf += Val(G("usejf").ToString)
            Next
            Dim sVipId As String = oIc.vipInfo.vipMid
            Dim s11 As String = ""
            Dim Str As String = ""
            '检查是不是原来这张卡
            s11 = check_ICIdOk(oIc)
            If s11 <> "OK" Then
                Return s11
            End If
            '判断剩余积分是不是足够
            If Sub_IC_Card(oIc, nUsesl, nUsejf) = False Then
                Return "IC卡兑换失败!!"
            End If
            bSubOk = True

            ' A fresh GUID is sent to the server as the check code and printed as the lookup code
            ' on the receipt.
            Dim sCheck As String = System.Guid.NewGuid.ToString
            ocl = New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)

            ' The server receives the rows as a compressed byte array, not as a DataTable.
            Dim G2() As Byte = Me.ZipDataTable(dTab)

            s11 = ocl.VipSubJfDh(XsUse.Sc, XsUse.Skj, XsUse.Sky, XsUse.Ny, sCheck, Nothing, G2)

            If s11 <> "OK" Then
                ' The reversal negates both amounts, so 2 and 150 become -2 and -150. If that
                ' write fails, an error slip with an empty lookup code is printed and "ERR:兑换错误"
                ' is returned. Otherwise the server's non-OK text falls through to the final
                ' Return.
                If oIc.is_Sub_OK = True Then
                    If Sub_IC_Card(oIc, 0 - nUsesl, 0 - nUsejf) = False Then
                        '写卡失败的情况下记录兑换的错误记录
                        PrintSubError("", nVfq, nUse, "not", "兑换的积分已经扣除,请查询!")
                        Return "ERR:兑换错误"
                    End If
                End If
            End If

            '将兑换写入卡片上,成功
            If s11 = "OK" Then
                If Me.XsUse.isPrint Then
                    ' Two copies are printed; the second is marked as the backup print.
                    For ii = 1 To 2
                        Dim Str11 As String = ""
                        XsUse.DisplayText = "积分兑换成功!"
                        For c = 0 To 3
                            Str11 += vbCrLf
                        Next

                        If ii = 2 Then
                            Str11 += "备份打印" & vbCrLf
                            Str11 += "会员:" & sVipId & vbCrLf
                        Else
                            Str11 += "会员:" & sVipId & vbCrLf
                        End If

                        Str11 += "===========================" & vbCrLf
                        Str11 += "  门店:" & XsUse.Sc & vbCrLf
                        Str11 += "收款机:" & XsUse.Jqh & vbCrLf
                        Str11 += "收款员:" & XsUse.Sky & vbCrLf
                        Str11 += "===========================" + vbCrLf
                        Str11 += "兑换前剩余积分:" + Format(nVfq, "########0.00") + vbCrLf
                        Str11 += "  兑换扣减积分:" + Format(nUse, "########0.00") + vbCrLf
                        Str11 += "  卡内剩余积分:" + Format(nVfh, "########0.00") + vbCrLf

                        Str11 += "===========================" & vbCrLf
                        Str11 += "打印时间:" & DateTime.Now.ToString & vbCrLf
                        Str11 += "          查询码          " & vbCrLf
                        Str11 += sCheck & vbCrLf
                        Str11 += "===========================" & vbCrLf
                        Str11 += " 欢迎下次光临 " & vbCrLf

                        For c = 0 To 3
                            Str11 += vbCrLf
                        Next
                        Me.EscPrint.PrintData.printString(Str11)
                    Next

                End If

            End If
            Return s11

        Catch ex As Exception
            ShowErr(ex)
            ' Points already taken off the card go back on it, as after a refusal.
            If bSubOk AndAlso Sub_IC_Card(oIc, 0 - nUsesl, 0 - nUsejf) = False Then PrintSubError("", nVfq, nUse, "not", "兑换的积分已经扣除,请查询!")
            ' Exception text becomes the result, so callers see a non-"OK" string.
            Return ex.Message
        Finally
            RaiseEvent ShowVipForm("兑换", "提交会员兑换请求...(23秒后超时.)", "", True)
            If ocl IsNot Nothing Then
                ocl.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Scans a card of any work type. Cards that map to ordinary members return Nothing, with
    ''' sVipIdShow set to their id and oIc cleared. Cards without the points feature are refused.
    ''' Otherwise the member's redeemable data is requested from the server by vipId. oIc receives
    ''' the scanned card only when a DataSet is returned.
    ''' </summary>
    Public Function VipJfdh_IC(ByRef sVipIdShow As String, ByRef oIc As ICCard_APP.ICProperty) As DataSet

        Dim sVipId As String = ""

        Dim Temp1 As New ICCard_APP.ICProperty

        Dim ox As New ICCard_APP.frmScanICCard(AddressOf checkICCard_StateOk)
        ' A config value that names no E_ICType member makes Enum.Parse throw before the dialog
        ' opens.
        ox.ICType = [Enum].Parse(GetType(E_ICType), XsUse.Para.ICCardType.Value)
        ox._CancKey = XsUse._CancKey
        ox.IC_Work_Type = ICCard_APP.frmScanICCard.E_ICWorkType._不限
        ox.ICMaker.TempIC_Property = Temp1
        ox.sPassword = XsUse.Para.ICCardPassword.Value
        ' "com3" becomes "COM3", then "3", then 3. A value with no leading digits gives port 0.
        ox.nPort = Val(Replace(UCase(XsUse.Para.ICCardPort.Value), "COM", ""))
        ox.CompanyID = XsUse.Para.ICCardQyId.Value
        ' The dialog blocks until it closes, and it fills Temp1 through ICMaker.TempIC_Property.
        ox.ShowDialog()
        Dim eResult As DialogResult = ox.DialogResult
        ox.Dispose()
        If eResult <> DialogResult.OK Then
            Temp1 = Nothing
            Return Nothing
        Else
            If check_IC_to_Vip(Temp1.vipInfo.vipId) = True Then
                sVipIdShow = Temp1.vipInfo.vipId

                Temp1 = Nothing
                oIc = Nothing
                Return Nothing
            End If
            If Temp1.VipHy.Hy_info_ifJf = False Then
                RaiseEvent ShowVipFormFix("IC卡会员", "没有积分功能不允许兑换", "", False)
                Temp1 = Nothing
                Return Nothing
            End If
            MakeDebugVipInfo(Temp1)
            sVipId = Temp1.vipInfo.vipId
            ' A blank id stops here, before any server call.
            If sVipId.Trim = "" Then Return Nothing
            Dim o As New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)

            RaiseEvent ShowVipForm("兑换", "IC会员兑换服务...(20秒后超时.)", "", False)
            Dim g() As Byte = o.VipJfDh("", XsUse.Sc, XsUse.Skj, XsUse.Sky, sVipId, "", -1, "")

            ' This branch returns before the Try below, so it must dispose the proxy and send the
            ' closing form event itself.
            If isError(g) = True Then
                o.Dispose()
                RaiseEvent ShowVipForm("兑换", "IC会员兑换服务...(20秒后超时.)", "", True)
                Temp1 = Nothing
                Return Nothing
            End If

            RaiseEvent ShowVipForm("兑换", "会员兑换服务...(20秒后超时.)", "", True)
            Dim oDataSet As DataSet = Nothing
            Try
                oDataSet = o.GetZipSDataSet(g)


                ' Assigned only after the reply is unpacked, so if GetZipSDataSet throws, the
                ' caller's card reference stays as it was.
                oIc = Temp1 '必须再设置一会

                Return oDataSet
            Catch ex As Exception
                Temp1 = Nothing
                WriteError(ex)
                MsgBox(ex.Message)
            Finally
                If o IsNot Nothing Then
                    o.Dispose()
                End If
            End Try
            Return Nothing

        End If

    End Function

    '进行会员的验证
    Public Sub SeekICVip()
        ' A card that maps to an ordinary member is passed to SeekVip by id, with Xs_IC_Card
        ' cleared. Any other card is handed with this instance to ShowSeekICVip.
        Dim Temp1 As New ICCard_APP.ICProperty
        Dim ReturnOk As Boolean = ScanIC_Card(Temp1, True)

        If ReturnOk = False Then
            Temp1 = Nothing
            XsUse.DisplayText = "查询IC卡错误!!"
            Return
        End If
        If check_IC_to_Vip(Temp1.vipInfo.vipId) = True Then
            Dim s29 As String = Temp1.vipInfo.vipId
            Temp1 = Nothing
            Xs_IC_Card = Nothing
            Me.SeekVip(s29)
            Return
        End If
        MakeDebugVipInfo(Temp1)
        Dim s(2) As String
        s(0) = "ICCARD"
        s(1) = "IC"
        s(2) = Temp1.vipInfo.vipId
        If Trim(s(2)) = "" Then Return
        RaiseEvent ShowSeekICVip("IC", "IC卡查询", Temp1, Me)
        Temp1 = Nothing
        Return
    End Sub

    ''' <summary>
    ''' Returns "OK" only when the dialog succeeds and both vipIds match ignoring case, so "ab12"
    ''' matches "AB12". The dialog is disposed on every path.
    ''' </summary>
    Private Function check_ICIdOk(ByVal oIC As ICCard_APP.ICProperty) As String
        Dim ox As New ICCard_APP.frmScanICCard(AddressOf checkICCard_StateOk)
        Dim Temp1 As New ICCard_APP.ICProperty
        Try
            ox.ICType = [Enum].Parse(GetType(E_ICType), XsUse.Para.ICCardType.Value)
            ox._CancKey = XsUse._CancKey
            ox.IC_Work_Type = ICCard_APP.frmScanICCard.E_ICWorkType._不限
            ox.ICMaker.TempIC_Property = Temp1
            ox.sPassword = XsUse.Para.ICCardPassword.Value
            ox.nPort = Val(Replace(UCase(XsUse.Para.ICCardPort.Value), "COM", ""))
            ox.CompanyID = XsUse.Para.ICCardQyId.Value

            ox.ShowDialog()
            If ox.DialogResult <> DialogResult.OK Then
                Return "没有检测到IC卡"
            End If
            MakeDebugVipInfo(Temp1)

            If UCase(oIC.vipInfo.vipId) <> UCase(Temp1.vipInfo.vipId) Then
                Return "此IC卡不是被查询的IC卡"
            End If
            Temp1 = Nothing
            Return "OK"
        Catch ex As Exception
            ShowErr(ex)
            Return ex.Message
        Finally
            If ox IsNot Nothing Then
                ox.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes an amount onto the card through the top-up dialog. sMode "JE" uses Fillje and cash
    ''' balance; every other mode uses Filljf and total points. nFq is read before the dialog and
    ''' nFh after it, from the same oIC the dialog updates. A negative nJe reverses an earlier
    ''' top-up. On success it sets is_Fill_Ok, which VipICFillV2 checks to block repeats.
    ''' </summary>
    Private Function Fill_IC_Card(ByVal sMode As String, ByVal oIC As ICCard_APP.ICProperty, ByVal nJe As Decimal, ByRef nFq As Decimal, ByRef nFh As Decimal) As Boolean
        Dim ox As New ICCard_APP.frmScanICCard(AddressOf checkICCard_StateOk)

        Try
            ox.ICType = [Enum].Parse(GetType(E_ICType), XsUse.Para.ICCardType.Value)
            ox._CancKey = XsUse._CancKey
            ox.IC_Work_Type = ICCard_APP.frmScanICCard.E_ICWorkType._充值
            ' Both fields are cleared so only the field for this mode carries an amount into the
            ' write.
            oIC.Fillje = 0
            oIC.Filljf = 0
            If sMode = "JE" Then
                '表示充值
                oIC.Fillje = nJe
                nFq = oIC.VipCash.Cash_data_Syje
            Else
                nFq = oIC.VipHy.Hy_data_TotalJf
                oIC.Filljf = nJe
            End If
            ox.ICMaker.TempIC_Property = oIC
            ox.sPassword = XsUse.Para.ICCardPassword.Value
            ox.nPort = Val(Replace(UCase(XsUse.Para.ICCardPort.Value), "COM", ""))
            ox.CompanyID = XsUse.Para.ICCardQyId.Value

            ox.ShowDialog()
            If ox.DialogResult <> DialogResult.OK Then
                Return False
            End If
            oIC.is_Fill_Ok = True
            If sMode = "JE" Then
                nFh = oIC.VipCash.Cash_data_Syje
            Else
                nFh = oIC.VipHy.Hy_data_TotalJf
            End If

            Return True
        Catch ex As Exception
            ShowErr(ex)
            Return False
        Finally
            If ox IsNot Nothing Then
                ox.Dispose()
            End If
        End Try


    End Function


    ''' <summary>
    ''' Queries bccard on the company server for the period, this store (XsUse.Sc) and type sXz.
    ''' "SKY" also filters on blr = register and czy = cashier, while "SKJ" filters on the register
    ''' only. Returns Nothing when the request or unpacking fails.
    ''' </summary>
    Public Function getFilldataTable(ByVal sNy As String, ByVal sMode As String, _
            ByVal sXz As String, ByVal sSkj As String, ByVal sSky As String) As DataTable
        Dim ocl As New GetWcfDataSet.AccWcfData(XsUse.Para.WcfSetupFile)
        Dim G1() As Byte
        Dim dTab As DataTable = Nothing
        Dim Str22 As String = ""
        If sMode = "SKY" Then
            Str22 = "select No1,ny,sx,id,mid,mc,xz,syje,bcje,bchje,ctime,blr,czy,cs,ifdel,ifdelyy "
            Str22 += " from bccard where ny='{0}' and no1='{1}' and xz='{2}' and blr='{3}' and czy='{4}'"
            ' Each value has its single quotes doubled, so an apostrophe stays inside its quoted
            ' literal: O'Neil becomes O''Neil.
            Str22 = String.Format(Str22, Replace(sNy, "'", "''"), Replace(XsUse.Sc, "'", "''"), Replace(sXz, "'", "''"), Replace(sSkj, "'", "''"), Replace(sSky, "'", "''"))
        End If
        If sMode = "SKJ" Then
            Str22 = "select No1,ny,sx,id,mid,mc,xz,syje,bcje,bchje,ctime,blr,czy,cs,ifdel,ifdelyy "
            Str22 += " from bccard where ny='{0}' and no1='{1}' and xz='{2}' and blr='{3}'"
            Str22 = String.Format(Str22, Replace(sNy, "'", "''"), Replace(XsUse.Sc, "'", "''"), Replace(sXz, "'", "''"), Replace(sSkj, "'", "''"))
        End If
        Try
            RaiseEvent ShowVipForm("充值/积分", "正在访问公司充值服务器.(20秒后超时.)", "", False)
            ' The server runs the query and returns a compressed table, which is unpacked locally.
            G1 = ocl.GetZipDataTable(Str22)

            dTab = ocl.UnZipDataTable(G1)
            Return dTab
        Catch ex As Exception
            ' This failure message is followed by the Finally event, so both events are raised in
            ' that order.
            RaiseEvent ShowVipForm("充值/积分", "登录充值服务器失败...", "", True)
            Return Nothing
        Finally
            RaiseEvent ShowVipForm("充值/积分", "正在登录充值/积分服务器...", "", True)
            ocl.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Logs a top-up as a sales row marked bz "FILL" and spno "BCCARD", with the amount in xsje,
    ''' the passed balance in dssl, and a new GUID as onlyid. Returns that GUID, or "ERROR" if
    ''' either insert throws.
    ''' </summary>
    Private Function WriteIc_Fill_To_Xs(ByVal sMode As String, ByVal oIC As ICCard_APP.ICProperty, ByVal nJe As Decimal, ByVal nSyje As Decimal) As String
        Dim oxs As New seaPosTableInfo.xsInfo
        Dim sDate As String = Format(System.DateTime.Now, "yyyy-MM-dd")
        ' Date and time come from two separate reads of Now.
        Dim sTime As String = format(System.DateTime.Now, "HH:mm:ss")
        Dim ss As String = System.Guid.NewGuid.ToString
        oxs.ny.value = XsUse.Ny
        oxs.bz.value = "FILL"
        oxs.sc.value = XsUse.Sc
        oxs.jqh.value = XsUse.Jqh
        oxs.sky.value = XsUse.Sky
        oxs.lsh.value = XsUse.Lsh
        oxs.ctime.value = sTime
        oxs.chgdate.value = sDate
        oxs.chgtime.value = sTime
        oxs.onlyid.value = ss
        oxs.spno.value = "BCCARD"
        oxs.longmc.value = oIC.vipInfo.vipMid
        oxs.mc.value = oIC.vipInfo.vipMc
        oxs.cd.value = oIC.vipInfo.vipId
        oxs.flno.value = "充值"
        oxs.dw.value = sMode
        oxs.spgg.value = "IC卡充值"
        oxs.xsje.value = nJe
        oxs.dssl.value = nSyje
        Try
            Dim str As String = oxs.InsertString("onlyid", "", False, False)

            ' The same insert is run twice, first in log mode and then in normal mode, leaving the
            ' connection in normal mode.
            Me.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.日志方式)
            Me.AccXs.RunSqlIud(str)
            Me.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.正常方式)
            Me.AccXs.RunSqlIud(str)
            Return ss
        Catch ex As Exception
            ShowFormFix("记录充值错误!!", ex.Message, "", False)
            Return "ERROR"
        Finally
            oxs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifies the card, refuses a repeat, writes the amount to the card, then logs it locally. If
    ''' logging fails, the card is re-written with the negated amount and an error slip is printed.
    ''' Val reads sJe, so "50.5" gives 50.5 and "abc" gives 0.
    ''' </summary>
    Public Function VipICFillV2(ByVal sMode As String, ByVal oIC As ICCard_APP.ICProperty, ByVal sPassword As String, ByVal sJe As String) As String
        If oIC Is Nothing Then
            Return "没有检测到IC卡!!"
        End If
        Dim s11 As String = "OK"
        Dim Str As String = ""
        Dim nValue As Decimal = 0, nFQ As Decimal = 0, nFH As Decimal = 0, nJe As Decimal = 0
        Dim sVipId As String = ""
        Dim sMid As String = ""
        Dim sLastNo As String = ""
        Dim sValue As String = ""
        Dim sOnlyId As String = ""
        Dim Str11 As String = ""
        sVipId = oIC.vipInfo.vipId
        sMid = oIC.vipInfo.vipMid
        s11 = check_ICIdOk(oIC)
        If s11 <> "OK" Then
            Return "Error!!读卡器上没有发现IC卡!!"
        End If

        nJe = Val(sJe)
        ' is_Fill_Ok is set by a successful Fill_IC_Card on this same object, so a second call
        ' with it is refused.
        If oIC.is_Fill_Ok = True Then
            Return "本卡本次已经充值成功!!已经重复操作!!"
        End If
        '重新刷卡更新卡内数据
        If Fill_IC_Card(sMode, oIC, Val(sJe), nFQ, nFH) = False Then
            PrintFillError("", nFQ, nJe, "FILL", "用户终止或读卡错误")
            Return "充值错误！！"
        End If
        sOnlyid = ""

        ' The before-value nFQ is what is stored in the dssl column.
        sOnlyid = WriteIc_Fill_To_Xs(sMode, oIC, Val(sJe), nFQ)
        WriteCount(1)
        If sOnlyid = "ERROR" Then
            '真为失败,撤消一下充值
            If Fill_IC_Card(sMode, oIC, 0 - Val(sJe), 0, 0) = False Then
                PrintFillError("", nFQ, nJe, "FILL", "因为数据库记录充值数据失败!将IC的重置会充值前发生错误!!!请刷卡检查避免损失" & vbCrLf & "【请重新查询卡内数据！！】")
                Return "充值错误！！反写数据失败!!"
            End If
            ' After a successful reversal the card is back at its starting value.
            nFH = nFQ
            PrintFillError("", nFQ, nJe, "FILL", "因为数据库记录充值数据失败!请刷卡检查避免损失" & vbCrLf & "【请重新查询卡内数据！！】")
            Return "充值失败!数据库写入错误"
        End If
        ' Packs before, amount, after and id, for example "OK:20,100,120,<guid>". The print loop
        ' strips "OK:", splits on commas and takes items 1 and 3.
        s11 = "OK:" & nFQ.ToString & "," & sJe.ToString & "," & nFH.ToString & "," & sOnlyid
        If XsUse.isPrint Then

            For ii As Integer = 1 To 2
                Str11 = ""
                sValue = ReplaceExp(s11, "OK:", "")
                nJe = Val(sValue.Split(",")(1))
                sOnlyId = sValue.Split(",")(3)
                XsUse.DisplayText = "充值成功!"
                For c = 0 To 3
                    Str11 += vbCrLf
                Next
                If ii = 2 Then
                    Str11 += "备份打印" & sMid & vbCrLf
                End If
                Str11 += "会员:" & sMid & vbCrLf
                Str11 += "===========================" & vbCrLf
                Str11 += "  门店:" & XsUse.Sc & vbCrLf
                Str11 += "收款机:" & XsUse.Jqh & vbCrLf
                Str11 += "收款员:" & XsUse.Sky & vbCrLf
                Str11 += "===========================" + vbCrLf
                ' "JE" prints money lines, "CS" count lines and "JF" points lines. Any other mode
                ' prints none of them.
                If sMode = "JE" Then
                    Str11 += "充值前金额:" + Format(nFQ, "########0.00") + vbCrLf
                    Str11 += "本次充值额:" + Format(nJe, "########0.00") + vbCrLf
                    Str11 += "充值后金额:" + Format(nFH, "########0.00") + vbCrLf
                End If
                If sMode = "CS" Then
                    Str11 += "充值前次数:" + Format(nFQ, "########0.00") + vbCrLf
                    Str11 += "本次充值数:" + Format(nJe, "########0.00") + vbCrLf
                    Str11 += "充值后次数:" + Format(nFH, "########0.00") + vbCrLf
                End If
                If sMode = "JF" Then
                    Str11 += "   变更前积分:" + Format(nFQ, "########0.00") + vbCrLf
                    Str11 += "本次变更积分:" + Format(nJe, "########0.00") + vbCrLf
                    Str11 += "   变更后积分:" + Format(nFH, "########0.00") + vbCrLf
                End If
                Str11 += "===========================" & vbCrLf
                Str11 += "打印时间:" & DateTime.Now.ToString & vbCrLf
                Str11 += "   查询码  " & vbCrLf
                Str11 += "----------------------------------------------" & vbCrLf
                Str11 += "    " & sOnlyId & vbCrLf
                Str11 += "===========================" & vbCrLf
                Str11 += " 欢迎下次光临 " & vbCrLf
                For c = 0 To 3
                    Str11 += vbCrLf
                Next
                Me.EscPrint.PrintData.printString(Str11)
            Next

        End If

        ' Callers get only the bare prefix; the detailed string is used just for the receipts.
        Return "OK:"


    End Function

End Class
