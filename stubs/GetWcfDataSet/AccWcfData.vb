' Stand-in for GetWcfDataSet.AccWcfData, the client of the head office's data server: it runs each request against a local SQLite database.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json.Linq
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace GetWcfDataSet

    ''' <summary>
    ''' The head office's server, played by a SQLite database: the file named by [AccWcfData] DataFile
    ''' in the setup file given to New (relative to that file's folder; default AccWcfData.db3 there).
    ''' A missing database is created from AccWcfData.sql (its tables and what they hold are described
    ''' there). Tables and data sets travel as GZip-compressed BinaryFormatter bytes (as the engine's
    ''' own ZipDataTable sends them); short status replies (NO, GQ, HV …) as text bytes.
    ''' </summary>
    Public Class AccWcfData
        Implements IDisposable

        Private ReadOnly oConn As SqliteConnection

        Public Sub New(ByVal sSetupFile As String)
            Dim sSetup As String = GetS.CVT(sSetupFile)
            Dim sDir As String = If(sSetup = "", AppDomain.CurrentDomain.BaseDirectory, Path.GetDirectoryName(Path.GetFullPath(sSetup)))
            Dim sFile As String = Path.Combine(sDir, GetS.RIni(sSetup, "AccWcfData", "DataFile", "AccWcfData.db3"))
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(sFile)))
            Dim dNew As Boolean = Not File.Exists(sFile)
            oConn = New SqliteConnection("Data Source=" & sFile)
            oConn.Open()
            If dNew Then
                Using oSql As New StreamReader(GetType(AccWcfData).Assembly.GetManifestResourceStream("AccWcfData.sql"), Encoding.UTF8)
                    Exec(oSql.ReadToEnd)
                End Using
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            oConn.Dispose()
        End Sub

#Region "database and packing"
        Private Function Query(ByVal sSql As String, ByVal sName As String, ParamArray oPars() As Object) As DataTable
            Using oCmd As SqliteCommand = MakeCommand(sSql, oPars), oAd As New SqliteDataAdapter(oCmd)
                Dim dTab As New DataTable(sName)
                oAd.Fill(dTab)
                Return dTab
            End Using
        End Function

        Private Function Exec(ByVal sSql As String, ParamArray oPars() As Object) As Integer
            Using oCmd As SqliteCommand = MakeCommand(sSql, oPars)
                Return oCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The values go in as @p0, @p1 … in order.</summary>
        Private Function MakeCommand(ByVal sSql As String, ByVal oPars() As Object) As SqliteCommand
            Dim oCmd As New SqliteCommand(sSql, oConn)
            For i As Integer = 0 To oPars.Length - 1
                oCmd.Parameters.AddWithValue("@p" & i, oPars(i))
            Next
            Return oCmd
        End Function

        Private Shared Function Pack(ByVal o As Object) As Byte()
            If TypeOf o Is DataTable Then DirectCast(o, DataTable).RemotingFormat = SerializationFormat.Binary
            If TypeOf o Is DataSet Then DirectCast(o, DataSet).RemotingFormat = SerializationFormat.Binary
            Using ms As New MemoryStream
                Using gz As New GZipStream(ms, CompressionMode.Compress, True)
                    Dim bf As New BinaryFormatter
                    bf.Serialize(gz, o)
                End Using
                Return ms.ToArray
            End Using
        End Function

        Private Shared Function Unpack(ByVal b() As Byte) As Object
            Using gz As New GZipStream(New MemoryStream(b), CompressionMode.Decompress)
                Dim bf As New BinaryFormatter
                Return bf.Deserialize(gz)
            End Using
        End Function

        Private Shared Function Text(ByVal s As String) As Byte()
            Return Encoding.Default.GetBytes(s)
        End Function

        Public Function UnZipDataTable(ByVal b() As Byte) As DataTable
            Return DirectCast(Unpack(b), DataTable)
        End Function

        ''' <summary>The set comes in binary remoting format, so that one of its tables can be packed again as the engine does.</summary>
        Public Function GetZipSDataSet(ByVal b() As Byte) As DataSet
            Dim ds As DataSet = DirectCast(Unpack(b), DataSet)
            ds.RemotingFormat = SerializationFormat.Binary
            Return ds
        End Function
#End Region

#Region "SQL requests"
        ''' <summary>The server speaks T-SQL: "select top n …" is run as "select … limit n".</summary>
        Private Shared Function FromTSql(ByVal sSql As String) As String
            Dim m As Match = Regex.Match(sSql, "^\s*select\s+top\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then Return "select " & m.Groups(2).Value & " limit " & m.Groups(1).Value
            Return sSql
        End Function

        ''' <summary>The first value the query gives ("" when no row), Nothing when the server fails.</summary>
        Public Function RunOneOnev2(ByVal sSql As String, ByVal sMode As String) As String
            Try
                Dim dTab As DataTable = Query(FromTSql(sSql), "Table")
                If dTab.Rows.Count = 0 Then Return ""
                Return GetS.CVT(dTab.Rows(0)(0))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function GetZipDataTable(ByVal sSql As String) As Byte()
            Return Pack(Query(FromTSql(sSql), "Table"))
        End Function
#End Region

#Region "members"
        ''' <summary>
        ''' A member card (sKind "TEL": by phone number) with its group, lists and item lists, or the
        ''' status: NO unknown, GS/ZF/TY lost/void/stopped, GQ past its last day, NG no group, NL no lists.
        ''' </summary>
        Public Function GetZVip(ByVal sMode As String, ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sKind As String, ByVal sId As String) As Byte()
            Try
                Return MemberReply(sKind, sId)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Function MemberReply(ByVal sKind As String, ByVal sId As String) As Byte()
            Dim dCard As DataTable = Query("select * from card where " & If(UCase(sKind) = "TEL", "tel", "id") & "=@p0 limit 1", "CARD", GetS.CVT(sId))
            If dCard.Rows.Count = 0 Then Return Text("NO")
            Dim oRow As DataRow = dCard.Rows(0)
            Dim sZf As String = UCase(GetS.CVT(oRow("zf")))
            If sZf = "GS" OrElse sZf = "ZF" OrElse sZf = "TY" Then Return Text(sZf)
            Dim sNy2 As String = GetS.CVT(oRow("ny2"))
            If sNy2 <> "" AndAlso String.CompareOrdinal(sNy2, Format(Date.Now, "yyyy-MM-dd")) < 0 Then Return Text("GQ")
            Return GroupReply(dCard, GetS.CVT(oRow("pid")))
        End Function

        ''' <summary>
        ''' A member lookup, or by sMode one of the server's commands whose request text comes in s1:
        ''' KarGo (activate), vouchers_get, VOU_PAY, VOU_PAY_PL (records "pid:id:…" in s5), AD_CANC_USE, AD_CANC_USE_PL
        ''' (pid:id list in s5); 折扣控制 (key=value list in s4) answers an r_class (RClass), 3PAY.SEEK_OD_HAVE
        ''' (xsny=…,od=… in s5) too. Vouchers are scanned and sent as "pid:id".
        ''' </summary>
        Public Function GetSeekZVip(ByVal sMode As String, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String, ByVal s5 As String) As Byte()
            Try
                Select Case sMode
                    Case "KarGo" : Return Text(KarGo(s1.Split(","c)))
                    Case "vouchers_get" : Return VouGet(s1.Split(","c))
                    Case "VOU_PAY" : Return Text(VouPay(s1.Split(","c), {s1.Split(","c)(4)}))
                    Case "VOU_PAY_PL" : Return Text(VouPay(s1.Split(","c), s5.Split(","c).Select(Function(s) s.Split(":"c)(1)).ToArray))
                    Case "AD_CANC_USE" : Return Text(VouCanc({IdOf(s1.Split(","c)(4))}))
                    Case "AD_CANC_USE_PL" : Return Text(VouCanc(s5.Split(","c).Select(AddressOf IdOf).ToArray, False))
                    Case "折扣控制" : Return ZkKz(Fields(s4))
                    Case "3PAY.SEEK_OD_HAVE" : Return OdHave(Regex.Match(s5, "xsny=([^,]*)").Groups(1).Value, Regex.Match(s5, ",od=(.*)$").Groups(1).Value)
                End Select
                Return MemberReply(s4, s5)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Whether a payment order number of the business day sNy is on a payment the tills have sent
        ''' (xsfk): an r_class, not packed, with r_v Have or No_Have.</summary>
        Private Function OdHave(ByVal sNy As String, ByVal sOd As String) As Byte()
            Dim n As Integer = Query("select 1 from xsfk where ny=@p0 and out_trade_no=@p1", "xsfk", sNy, sOd).Rows.Count
            Using ms As New MemoryStream
                Call New BinaryFormatter().Serialize(ms, New smartOneLight.r_class With {.r_code = "OK", .r_v = If(n > 0, "Have", "No_Have")})
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>A ticket (vip_pq_lists) with its group: NO unknown, QN not valid.</summary>
        Public Function GetQVip(ByVal sMode As String, ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sKind As String, ByVal sId As String) As Byte()
            Try
                Dim dQ As DataTable = Query("select id, zt, pid from vip_pq_lists where id=@p0", "VIP_PQ_LISTS", GetS.CVT(sId))
                If dQ.Rows.Count = 0 Then Return Text("NO")
                If UCase(GetS.CVT(dQ.Rows(0)("zt"))) <> "Y" Then Return Text("QN")
                Return GroupReply(dQ, GetS.CVT(dQ.Rows(0)("pid")))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Function GroupReply(ByVal dFirst As DataTable, ByVal sPid As String) As Byte()
            Dim ds As New DataSet
            ds.Tables.Add(dFirst)
            Dim dGroup As DataTable = Query("select id, name from yw_group where id=@p0", "YW_GROUP", sPid)
            If dGroup.Rows.Count = 0 Then Return Text("NG")
            Dim dLists As DataTable = Query("select * from yw_lists where pid=@p0", "YW_LISTS", sPid)
            If dLists.Rows.Count = 0 Then Return Text("NL")
            ds.Tables.Add(dGroup)
            ds.Tables.Add(dLists)
            ds.Tables.Add(Query("select * from vip_lw_lists where pid=@p0", "VIP_LW_LISTS", sPid))
            ds.Tables.Add(Query("select * from vip_xz_lists where pid=@p0", "VIP_XZ_LISTS", sPid))
            Const sTc As String = "(select valuemain from yw_lists where pid=@p0)"
            ds.Tables.Add(Query("select * from vip_spgroupmx where parentid in " & sTc, "SPGROUPMX", sPid))
            ds.Tables.Add(Query("select * from vip_spgroupmx2 where pid in (select id from vip_spgroupmx where parentid in " & sTc & ")", "SPGROUPMX2", sPid))
            If Query("select 1 from vip_jf_use where pid=@p0", "T", sPid).Rows.Count > 0 Then
                For Each sJf As String In {"vip_jf_use", "vip_jf_lw", "vip_jf_fb"}
                    ds.Tables.Add(Query("select * from " & sJf & " where pid=@p0", sJf.ToUpper, sPid))
                Next
            End If
            Return Pack(ds)
        End Function

        Private Function FindCard(ByVal sId As String) As DataRow
            Dim dCard As DataTable = Query("select * from card where id=@p0", "CARD", GetS.CVT(sId))
            Return If(dCard.Rows.Count = 0, Nothing, dCard.Rows(0))
        End Function

        ''' <summary>
        ''' Tops up card sId by nJe: sMode JE money (syje), CS uses (sycs), JF points (jf), and records it
        ''' in bccard; "检测充值" only checks. sNy is the business date, optionally followed by ";"-parts
        ''' with pay_mode=… Answers "OK:before,amount,after,record id" or why not.
        ''' </summary>
        Public Function VipFill(ByVal sMode As String, ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sId As String, ByVal sPassword As String, ByVal nJe As Double, ByVal sNy As String) As String
            Try
                Return Fill(sMode, sSc, sSkj, sSky, sId, sPassword, CDec(nJe), sNy)
            Catch ex As Exception
                Return "ERR:" & ex.Message
            End Try
        End Function

        Private Function Fill(ByVal sMode As String, ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sId As String, ByVal sPassword As String, ByVal nAdd As Decimal, ByVal sNy As String) As String
            Dim oCard As DataRow = FindCard(sId)
            If oCard Is Nothing Then Return "没有找到这个会员信息:" & sId
            If UCase(GetS.CVT(oCard("zf"))) <> "Y" Then Return "此会员卡不能使用:" & GetS.CVT(oCard("zf"))
            If GetS.CVT(oCard("kl")) <> "" AndAlso GetS.CVT(oCard("kl")) <> GetS.CVT(sPassword) Then Return "会员密码错误"
            If nAdd <= 0 Then Return "充值数额必须大于0"
            Dim sCol As String = If(sMode = "CS", "sycs", If(sMode = "JF", "jf", "syje"))
            Dim nBefore As Decimal = GetS.CNT(oCard(sCol))
            If sMode = "检测充值" Then Return "OK:" & nBefore.ToString & "," & nAdd.ToString & "," & (nBefore + nAdd).ToString & ","
            If sCol = "syje" AndAlso sMode <> "JE" Then Return "不能识别的充值方式:" & sMode
            Dim sParts() As String = GetS.CVT(sNy).Split(";"c)
            Dim m As Match = Regex.Match(GetS.CVT(sNy), "pay_mode=([^,;]*)")
            Dim sOnly As String = Guid.NewGuid.ToString
            Using oTr As SqliteTransaction = oConn.BeginTransaction
                Exec("update card set " & sCol & "=" & sCol & "+@p0 where id=@p1", nAdd, sId)
                Exec("insert into bccard(No1,ny,sx,id,mid,mc,xz,syje,bcje,bchje,ctime,blr,czy,onlyid) values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13)",
                     sSc, sParts(0), If(m.Success, m.Groups(1).Value, ""), sId, oCard("mid"), oCard("mc"), sMode, nBefore, nAdd, nBefore + nAdd,
                     Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), sSkj, sSky, sOnly)
                oTr.Commit()
            End Using
            Return "OK:" & nBefore.ToString & "," & nAdd.ToString & "," & (nBefore + nAdd).ToString & "," & sOnly
        End Function

        Public Function changeVipPassword(ByVal sSc As String, ByVal sJqh As String, ByVal sSky As String, ByVal sId As String, ByVal sNew As String, ByVal sNew2 As String, ByVal sOld As String, ByVal oOther As Object) As String
            If sNew <> sNew2 Then Return "两次输入的密码不相同"
            If Exec("update card set kl=@p0 where id=@p1", GetS.CVT(sNew), GetS.CVT(sId)) = 0 Then Return "没有找到这个会员信息:" & sId
            Return "OK"
        End Function
#End Region

#Region "points"
        ''' <summary>
        ''' What member sVipId can take for points: tables CARD (id, mid, mc, jf) and JFDH (vipid, spno,
        ''' mc, jf each, sl in stock, usesl and usejf to fill in and send back through VipSubJfDh);
        ''' NO unknown member, -0 / 0 points below / at zero, ND nothing to take.
        ''' </summary>
        Public Function VipJfDh(ByVal s1 As String, ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sVipId As String, ByVal s6 As String, ByVal n7 As Integer, ByVal s8 As String) As Byte()
            Try
                Dim dCard As DataTable = Query("select id, mid, mc, jf from card where id=@p0", "CARD", GetS.CVT(sVipId))
                If dCard.Rows.Count = 0 Then Return Text("NO")
                Dim nJf As Decimal = GetS.CNT(dCard.Rows(0)("jf"))
                If nJf < 0 Then Return Text("-0")
                If nJf = 0 Then Return Text("0")
                Dim dItems As DataTable = Query("select @p0 as vipid, spno, mc, jf, sl, 0 as usesl, 0 as usejf from vip_jfdh where sl>0", "JFDH", GetS.CVT(sVipId))
                If dItems.Rows.Count = 0 Then Return Text("ND")
                Dim ds As New DataSet
                ds.Tables.Add(dCard)
                ds.Tables.Add(dItems)
                Return Pack(ds)
            Catch ex As Exception
                Return Text("EA")
            End Try
        End Function

        ''' <summary>
        ''' Redeems the rows of the packed table (vipid, spno, usesl, usejf) under request id sCheck: the
        ''' points come off each member's card and the items off stock (spno ________ is no item).
        ''' "OK", or why nothing was redeemed. sCheck "JFDH_DJ:id" redeems the head office's document
        ''' id instead (JfdhDj).
        ''' </summary>
        Public Function VipSubJfDh(ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sNy As String, ByVal sCheck As String, ByVal o6 As Object, ByVal bData As Byte()) As String
            Try
                If GetS.CVT(sCheck).StartsWith("JFDH_DJ:") Then Return JfdhDj(sSc, sSkj, sSky, sNy, sCheck.Substring(8))
                If bData Is Nothing Then Return "没有兑换数据:" & sCheck
                If Query("select 1 from vip_jfdh_log where onlyid=@p0", "T", sCheck).Rows.Count > 0 Then Return "此兑换已经提交过:" & sCheck
                Dim dTab As DataTable = UnZipDataTable(bData)
                Using oTr As SqliteTransaction = oConn.BeginTransaction
                    For Each oRow As DataRow In dTab.Rows
                        Dim sVip As String = GetS.CVT(oRow("vipid")), sSpno As String = GetS.CVT(oRow("spno"))
                        Dim nSl As Decimal = GetS.CNT(oRow("usesl")), nJf As Decimal = GetS.CNT(oRow("usejf"))
                        If Exec("update card set jf=jf-@p0 where id=@p1 and jf>=@p0", nJf, sVip) = 0 Then Return "会员积分不足或没有此会员:" & sVip
                        If sSpno <> "________" AndAlso nSl <> 0 AndAlso Exec("update vip_jfdh set sl=sl-@p0 where spno=@p1 and sl>=@p0", nSl, sSpno) = 0 Then Return "兑换商品库存不足:" & sSpno
                        Exec("insert into vip_jfdh_log values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8)", sCheck, sSc, sSkj, sSky, sNy, sVip, sSpno, nSl, nJf)
                    Next
                    oTr.Commit()
                End Using
                Return "OK"
            Catch ex As Exception
                Return "ERR:" & ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Redeems document sId of vip_jfdh_dj once: its points come off the member's card. The reply
        ''' is a JSON object: r_code OK with the slip in print_string, or r_code NO with why in r_msg.
        ''' </summary>
        Private Function JfdhDj(ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sNy As String, ByVal sId As String) As String
            Dim dDj As DataTable = Query("select d.*, c.mc as vipmc from vip_jfdh_dj d left join card c on c.id=d.vipid where d.id=@p0", "T", sId)
            Dim sMsg As String = "没有找到兑换单据:" & sId
            If dDj.Rows.Count > 0 Then
                Dim oDj As DataRow = dDj.Rows(0)
                sMsg = "此兑换单据已经兑换过:" & sId
                If GetS.CVT(oDj("zt")) <> "Y" Then
                    Using oTr As SqliteTransaction = oConn.BeginTransaction
                        sMsg = "会员积分不足或没有此会员:" & GetS.CVT(oDj("vipid"))
                        If Exec("update card set jf=jf-@p0 where id=@p1 and jf>=@p0", oDj("jf"), oDj("vipid")) > 0 Then
                            Exec("update vip_jfdh_dj set zt='Y' where id=@p0", sId)
                            Exec("insert into vip_jfdh_log values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8)", "JFDH_DJ:" & sId, sSc, sSkj, sSky, sNy, oDj("vipid"), oDj("spno"), oDj("sl"), oDj("jf"))
                            oTr.Commit()
                            Dim sSlip As String = "积分兑换单:" & sId & vbCrLf & "会员:" & GetS.CVT(oDj("vipid")) & " " & GetS.CVT(oDj("vipmc")) & vbCrLf &
                                "兑换:" & GetS.CVT(oDj("spno")) & " " & GetS.CVT(oDj("mc")) & " x " & GetS.CVT(oDj("sl")) & vbCrLf &
                                "扣减积分:" & GetS.CVT(oDj("jf")) & vbCrLf & "剩余积分:" & GetS.CVT(FindCard(GetS.CVT(oDj("vipid")))("jf")) & vbCrLf &
                                "门店:" & sSc & " 收款机:" & sSkj & " 收款员:" & sSky & " 日结日期:" & sNy & vbCrLf
                            Return New JObject From {{"r_code", "OK"}, {"r_msg", ""}, {"print_string", sSlip}}.ToString
                        End If
                    End Using
                End If
            End If
            Return New JObject From {{"r_code", "NO"}, {"r_msg", sMsg}}.ToString
        End Function

        ''' <summary>
        ''' Posts a member checkout (sOnlyId the sale's id, once only: HV): per row, mode XS with a 积分 list
        ''' adds je1 points, JZ takes je off the money, LY takes one use off, "?" only asks. The reply
        ''' is a table named OK with each card's money (J), points (F) and uses (C) before (QH Q) and after
        ''' (H), or named ERR when a balance would go below zero (nothing is posted then). A ticket's row
        ''' (tag O, vipid the ticket) uses the ticket up once (vip_pq_lists zt N); NO when it is not valid.
        ''' </summary>
        Public Function VipJzSub(ByVal sSc As String, ByVal sSkj As String, ByVal sSky As String, ByVal sNy As String, ByVal sLsh As String, ByVal sOnlyId As String, ByVal bMode As Byte(), ByVal bData As Byte()) As Byte()
            Try
                If Query("select 1 from vip_jz_sub where onlyid=@p0", "T", sOnlyId).Rows.Count > 0 Then Return Text("HV")
                Dim dTab As DataTable = UnZipDataTable(bData)
                Dim dBefore As New Dictionary(Of String, DataRow)
                Dim sTickets As List(Of String) = dTab.Rows.Cast(Of DataRow).Where(Function(r) GetS.CVT(r("tag")) = "O").Select(Function(r) GetS.CVT(r("vipid"))).ToList
                For Each oRow As DataRow In dTab.Rows
                    Dim sVip As String = GetS.CVT(oRow("vipid"))
                    If dBefore.ContainsKey(sVip) OrElse sTickets.Contains(sVip) Then Continue For
                    Dim oCard As DataRow = FindCard(sVip)
                    If oCard Is Nothing Then Return Text("NO")
                    dBefore(sVip) = oCard
                Next
                Dim dReply As New DataTable("OK")
                For Each sCol As String In {"mode", "je", "id", "QH"}
                    dReply.Columns.Add(sCol, GetType(String))
                Next
                Dim sUsed As New HashSet(Of String)
                Using oTr As SqliteTransaction = oConn.BeginTransaction
                    For Each oRow As DataRow In dTab.Rows
                        Dim sGroup As String = GetS.CVT(oRow("viptype")).Split("."c)(0)
                        Dim nJe As Decimal = GetS.CNT(oRow("je")), nJe1 As Decimal = GetS.CNT(oRow("je1"))
                        Dim sSet As String = "", nBy As Decimal = 0
                        Select Case UCase(GetS.CVT(oRow("mode")))
                            Case "XS" : If sGroup = "积分" Then sSet = "jf=jf+@p1" : nBy = nJe1
                            Case "JZ" : If sGroup = "积分" Then sSet = "jf=jf+@p1" : nBy = nJe1 Else sSet = "syje=syje-@p1" : nBy = nJe
                            Case "LY" : sSet = "sycs=sycs-@p1" : nBy = 1
                        End Select
                        Dim sVip As String = GetS.CVT(oRow("vipid"))
                        If sTickets.Contains(sVip) Then
                            If sUsed.Add(sVip) AndAlso Exec("update vip_pq_lists set zt='N' where id=@p0 and zt='Y'", sVip) = 0 Then Return Text("NO")
                        ElseIf sSet <> "" Then
                            Exec("update card set " & sSet & " where id=@p0", sVip, nBy)
                        End If
                        Exec("insert into vip_jz_sub values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13)", sOnlyId, sSc, sSkj, sSky, sNy, sLsh,
                             oRow("mode"), oRow("tag"), oRow("pid"), oRow("ywlistid"), oRow("vipid"), oRow("viptype"), nJe, nJe1)
                    Next
                    For Each sVip As String In dBefore.Keys
                        Dim oAfter As DataRow = FindCard(sVip)
                        If GetS.CNT(oAfter("syje")) < 0 OrElse GetS.CNT(oAfter("jf")) < 0 OrElse GetS.CNT(oAfter("sycs")) < 0 Then
                            dReply.TableName = "ERR"
                            Return Pack(dReply)
                        End If
                        For Each sPair As String In {"J:syje", "F:jf", "C:sycs"}
                            Dim sCol As String = sPair.Substring(2)
                            dReply.Rows.Add(sPair.Substring(0, 1), GetS.CVT(dBefore(sVip)(sCol)), sVip, "Q")
                            dReply.Rows.Add(sPair.Substring(0, 1), GetS.CVT(oAfter(sCol)), sVip, "H")
                        Next
                    Next
                    oTr.Commit()
                End Using
                Return Pack(dReply)
            Catch ex As Exception
                Return Text("NO")
            End Try
        End Function
#End Region

#Region "vouchers and activation"
        ''' <summary>The voucher's id in a code "pid:id" (the activity, then the voucher).</summary>
        Private Shared Function IdOf(ByVal sCode As String) As String
            Return sCode.Substring(sCode.IndexOf(":"c) + 1)
        End Function

        ''' <summary>Request fields: 0 command, 1 store, 2 till, 3 cashier, 4 voucher/card, 5 business date … (10 sale total).</summary>
        Private Function VouGet(ByVal sReq() As String) As Byte()
            Dim dList As DataTable = Query("select pid, id, p_id, fans_id, spno, new_price, order_sl, xs_info, zt, sc, skj from vou_list where id=@p0", "vou_list", IdOf(sReq(4)))
            If dList.Rows.Count = 0 Then Return Text("没有找到此活动券:" & sReq(4))
            Dim oRow As DataRow = dList.Rows(0)
            If GetS.CVT(oRow("zt")) = "U" Then Return Text("此活动券已经使用:" & sReq(4))
            If GetS.CVT(oRow("zt")) = "L" AndAlso (GetS.CVT(oRow("sc")) <> sReq(1) OrElse GetS.CVT(oRow("skj")) <> sReq(2)) Then Return Text("此活动券正在其他收款机使用:" & sReq(4))
            Exec("update vou_list set zt='L', sc=@p0, skj=@p1 where id=@p2", sReq(1), sReq(2), IdOf(sReq(4)))
            For Each sCol As String In {"zt", "sc", "skj"}
                dList.Columns.Remove(sCol)
            Next
            Dim ds As New DataSet
            ds.Tables.Add(Query("select id, vou_mode, tj_je, ms, je from vou where id=@p0", "vou", oRow("pid")))
            ds.Tables.Add(dList)
            ds.Tables.Add(Query("select pid, mode, id from vou_tj where pid=@p0", "vou_tj", oRow("pid")))
            Return Pack(ds)
        End Function

        ''' <summary>Marks the vouchers used by this sale (all or none): "OK:" and their number.</summary>
        Private Function VouPay(ByVal sReq() As String, ByVal sIds() As String) As String
            Using oTr As SqliteTransaction = oConn.BeginTransaction
                For Each sId As String In sIds
                    If Exec("update vou_list set zt='U', sc=@p0, skj=@p1, lsh=@p2 where id=@p3 and zt<>'U'", sReq(1), sReq(2), If(sReq.Length > 10, sReq(10), ""), sId) = 0 Then
                        Return "活动券不存在或已经使用:" & sId
                    End If
                Next
                oTr.Commit()
            End Using
            Return "OK:" & sIds.Length.ToString
        End Function

        ''' <summary>Gives vouchers taken by a sale back: "OK", or why not. The batch (bUsedIsErr False, sent
        ''' whenever a till clears its sale, a checked-out one too) leaves used ones as they are.</summary>
        Private Function VouCanc(ByVal sIds() As String, Optional ByVal bUsedIsErr As Boolean = True) As String
            For Each sId As String In sIds
                If bUsedIsErr AndAlso Query("select 1 from vou_list where id=@p0 and zt='U'", "T", sId).Rows.Count > 0 Then Return "活动券已经使用,不能撤销:" & sId
            Next
            For Each sId As String In sIds
                Exec("update vou_list set zt='Y', sc='', skj='' where id=@p0 and zt='L'", sId)
            Next
            Return "OK"
        End Function

        ''' <summary>"k=v,k=v" as a lookup; a key that is not there reads "".</summary>
        Private Shared Function Fields(ByVal s As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each sPair As String In GetS.CVT(s).Split(","c)
                If sPair.Contains("=") Then d(sPair.Substring(0, sPair.IndexOf("="c))) = sPair.Substring(sPair.IndexOf("="c) + 1)
            Next
            For Each sKey As String In {"sc", "zk_mode", "xsny", "od"}
                If Not d.ContainsKey(sKey) Then d(sKey) = ""
            Next
            Return d
        End Function

        ''' <summary>An r_class reply as the server sends one: BinaryFormatter bytes, not compressed.</summary>
        Private Shared Function RClass(ByVal sCode As String, ByVal sMsg As String, ByVal sV As String) As Byte()
            Using ms As New MemoryStream
                Call New BinaryFormatter().Serialize(ms, New smartOneLight.r_class With {.r_code = sCode, .r_msg = sMsg, .r_v = sV})
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>Whether the store (sc) may give a controlled discount of mode zk_mode: a zk_kz row for it or for every store.</summary>
        Private Function ZkKz(ByVal dReq As Dictionary(Of String, String)) As Byte()
            If Query("select 1 from zk_kz where (sc=@p0 or sc='') and zk_mode=@p1", "T", dReq("sc"), dReq("zk_mode")).Rows.Count > 0 Then Return RClass("OK", "", "")
            Return RClass("NO", "门店【" & dReq("sc") & "】没有【" & dReq("zk_mode") & "】的折扣权限", "")
        End Function

        ''' <summary>Request fields: 0 store, 1 till, 2 cashier, 3 card code, 4 business date, 5 date, 6 time …</summary>
        Private Function KarGo(ByVal sReq() As String) As String
            Dim dK As DataTable = Query("select zt, ms from kargo where id=@p0", "T", sReq(3))
            If dK.Rows.Count = 0 Then Return "激活码不存在:" & sReq(3)
            If GetS.CVT(dK.Rows(0)("zt")) = "Y" Then Return "此卡已经激活:" & sReq(3)
            Exec("update kargo set zt='Y', sc=@p0, ny=@p1, ctime=@p2 where id=@p3", sReq(0), sReq(4), sReq(5) & " " & sReq(6), sReq(3))
            Return "OK:" & GetS.CVT(dK.Rows(0)("ms")).Replace("{id}", sReq(3))
        End Function
#End Region

    End Class

End Namespace
