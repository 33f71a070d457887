Imports System.IO
Imports System.Net
Imports System.Text
Imports seaPosTableInfo
Imports Xunit

''' <summary>Printing and templates (N), logging (P), speech (Q), the web-app command (R) and the utilities (S) on the example's till.</summary>
Public Class MiscJobTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own empty
    ''' temporary folder for the till's files and templates.
    ''' </summary>
    Private ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Printer output under EscOut and Speech.Log are read from this folder, which, unlike sWork,
    ''' is shared by every test and every run.
    ''' </summary>
    Private ReadOnly sBase As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly oSet As XsSetInfo

    ''' <summary>
    ''' The folder must exist before MakeTill is given it. The settings file is then pointed into
    ''' it, so the print and WebApi sections the tests write stay with this test.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sWork)
        oSet = Example.Program.MakeTill(sWork)
        oSet.XsUse.Para.WcfParaSetupFile = Path.Combine(sWork, "parasetup.Ini")
    End Sub

    ''' <summary>
    ''' Xssl and Text are set before every AddSp, and the assertion stops the test at the first code
    ''' that is not answered with "OK".
    ''' </summary>
    Private Sub Sell(ParamArray sCodes() As String)
        For Each sCode As String In sCodes
            oSet.XsUse.Xssl = 1
            oSet.XsUse.Text = sCode
            Assert.Equal("OK", oSet.AddSp())
        Next
    End Sub

    ''' <summary>A template file of the given lines in the work folder, under a new name.</summary>
    Private Function Template(ParamArray sLines() As String) As String
        ' A GUID name keeps templates apart. Because UsePrinter names the printer after the file,
        ' Printed finds each template's output under the same name.
        Dim sFile As String = Path.Combine(sWork, Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(sFile, String.Join(vbLf, sLines))
        Return sFile
    End Function

    ''' <summary>What the printer named like the file sFile has printed, lines joined by "|".</summary>
    Private Function Printed(sFile As String) As String
        ' The printer writes to EscOut\<name>.txt under the base folder, where the name is the
        ' template's file name without its extension, as UsePrinter passes it.
        Dim sOut As String = Path.Combine(sBase, "EscOut", Path.GetFileNameWithoutExtension(sFile) & ".txt")
        ' Carriage returns are dropped first, so CRLF and LF endings each become one "|":
        ' "Cola\r\n----\r\n" gives "Cola|----|". A printer that printed nothing leaves no file and
        ' gives "".
        Return If(File.Exists(sOut), File.ReadAllText(sOut).Replace(vbCr, "").Replace(vbLf, "|"), "")
    End Function

    ''' <summary>The till's receipt printer over the template sFile.</summary>
    Private Sub UsePrinter(sFile As String)
        ' A new PrintClass is made each time, with its ReplFieldValue and GetForNum delegates
        ' bound to the till's own methods of those names.
        oSet.EscPrint = New Esc_Print.PrintClass With {.ReplFieldValue = AddressOf oSet.ReplFieldValue, .GetForNum = AddressOf oSet.GetForNum}
        ' The template is loaded as the receipt printer under its file name without extension,
        ' which is the name Printed looks for.
        oSet.EscPrint.LoadPrintAidFile(Esc_Print.PrintClass.E_device.Printer, Path.GetFileNameWithoutExtension(sFile), sFile, "", "", oSet.XsUse.Para)
    End Sub

    <Fact>
    Public Sub Receipt_ListsLinesCashDiscountAndTheStoresExtraBlock()
        ' print_EXT=1-3 names three extra lines, but only 1 and 2 exist, and the expected output
        ' has just those two, with the fields filled in as 0001 and 01. print_NO=5 prints as
        ' nothing between the brackets.
        File.WriteAllText(oSet.XsUse.Para.WcfParaSetupFile, "[扩展打印]" & vbLf & "print_EXT=1-3" & vbLf & "print_EXT_1=Store {xsUse.Sc} till {Para.Skjno}" & vbLf & "print_EXT_2=Bye" & vbLf & "print_NO=5")
        ' Each sale line prints its name and amount. The field nosuch, followed by "||?", prints
        ' "?(Err)" on every line.
        Dim sFile As String = Template("[Print]", "{FOR XS}", "{@XS.longmc} {@XS.xsje|0.00} {@XS.nosuch||?}", "{NEXT}",
                                       "{FOR XJZK}", "{@XJZK.longmc} {@XJZK.xsje|0.00}", "{NEXT}", "Total {|0.00|@Xsje}", "{@PRINT.EXT}", "<{@PRINT.NO}>")
        UsePrinter(sFile)
        ' Worked total: Cola 3.50 plus Chips 6.00, less the discount of 1 entered for XJJEZK,
        ' gives the 8.50 printed after "Total".
        Sell("00000001", "00000002")
        oSet.XsUse.Text = "1"
        oSet.XJJEZK()
        oSet.PrintData()
        ' Every print job in these tests ends with a "----" line.
        Assert.Equal("Cola 330ml 3.50 ?(Err)|Chips 100g 6.00 ?(Err)|小计金额折扣减(-1) -1.00|Total 8.50|Store 0001 till 01|Bye|<>|----|", Printed(sFile))
    End Sub

    <Fact>
    Public Sub Slip_PrintsOnlyWhenPrintingIsOn()
        Dim sFile As String = Template("[Print]")
        UsePrinter(sFile)
        oSet.PrintString("Cancelled 3.50")
        ' With Print set to "N", the second PrintString adds nothing to the output.
        oSet.XsUse.Para.Print.Value = "N"
        oSet.PrintString("not printed")
        Assert.Equal("Cancelled 3.50|----|", Printed(sFile))
        Assert.False(Esc_Print.Tools.isForce_Print)
    End Sub

    <Fact>
    Public Sub AidPrinters_SavedLoadedAndEachPrintsItsDepartmentsLines()
        Dim sText As String = Template("[Print]", "{FOR XS}", "{@XS.longmc} x{@XS.xssl|0}", "{NEXT}")
        ' The .frx file itself is never written, only the .config beside it. Its XS_Fields entry
        ' lists the fields the output dumps (spno, xssl, {ROWID}), and the output keeps the names
        ' on the left, not the captions.
        Dim sFrx As String = Path.Combine(sWork, Guid.NewGuid().ToString("N") & ".frx")
        File.WriteAllText(Path.ChangeExtension(sFrx, ".config"), "[tables]" & vbLf & "XS_Fields=spno=Code,xssl=Qty,{ROWID}=No")
        ' The ALL printer's template is named "All" plus the .frx name and gets a copy of the same
        ' .config, so it dumps the same three fields.
        Dim sAll As String = Path.Combine(sWork, "All" & Path.GetFileName(sFrx))
        File.Copy(Path.ChangeExtension(sFrx, ".config"), Path.ChangeExtension(sAll, ".config"))
        Dim sIdle As String = Template("[Print]", "idle")
        ' Where the engine looks: one folder above the program's (the runner's base has no trailing separator).
        Dim oList As New PrintList With {.saveFile = Path.GetFullPath(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "..\PrintList.Xml")}
        ' K1 is the only department with a Bmmc, and "Kitchen" prints as the first line of its
        ' output.
        oList.items.Add(New PrinterItem With {.printerName = Path.GetFileNameWithoutExtension(sText), .printerTemplate = sText, .BmId = "K1", .Bmmc = "Kitchen"})
        oList.items.Add(New PrinterItem With {.printerName = Path.GetFileNameWithoutExtension(sFrx), .printerTemplate = sFrx, .BmId = "K2"})
        ' No sale line is put in K3, so this printer must print nothing.
        oList.items.Add(New PrinterItem With {.printerName = Path.GetFileNameWithoutExtension(sIdle), .printerTemplate = sIdle, .BmId = "K3"})
        ' This disabled ALL printer shares the idle template and so the output file of the K3
        ' printer; the empty result shows that neither one printed.
        oList.items.Add(New PrinterItem With {.printerName = Path.GetFileNameWithoutExtension(sIdle), .printerTemplate = sIdle, .BmId = "ALL", .isEnabled = False})
        oList.items.Add(New PrinterItem With {.printerName = Path.GetFileNameWithoutExtension(sAll), .printerTemplate = sAll, .BmId = "ALL"})
        Assert.True(oList.SaveToFile())
        oSet.XsUse.Para.usePrintAid.Value = "Y"
        ' The list file sits outside the work folder, so it is deleted, and its folder too once
        ' that is empty, even when loading throws.
        Try
            oSet.LoadPrintAidList(oSet.XsUse)
        Finally
            File.Delete(oList.saveFile)
            If Not Directory.EnumerateFileSystemEntries(Path.GetDirectoryName(oList.saveFile)).Any Then Directory.Delete(Path.GetDirectoryName(oList.saveFile))
        End Try
        Assert.NotNull(oSet.PrintAidList)
        ' Three lines are sold: Cola, Chips, Cola. The first goes to K1 and the second to K2; the
        ' third keeps its own department, so only ALL prints it.
        Sell("00000001", "00000002", "00000001")
        oSet.XsItems(0).Sc0.flno2.value = "K1"
        oSet.XsItems(1).Sc0.flno2.value = "K2"
        oSet.PrintData()
        Assert.Equal("Kitchen|Cola 330ml x1|----|", Printed(sText))
        ' The .frx printer dumps its one line under [Table_XS] as tab-separated field=value pairs,
        ' with {ROWID} counted from 1 within this printer's rows.
        Assert.Equal("[Table_XS]|spno=00000002" & vbTab & "xssl=1" & vbTab & "{ROWID}=1|----|", Printed(sFrx))
        Assert.Equal("", Printed(sIdle))
        ' ALL gets all three rows, numbered 1 to 3 in sale order.
        Assert.Equal("[Table_XS]|spno=00000001" & vbTab & "xssl=1" & vbTab & "{ROWID}=1|spno=00000002" & vbTab & "xssl=1" & vbTab & "{ROWID}=2|spno=00000001" & vbTab & "xssl=1" & vbTab & "{ROWID}=3|----|", Printed(sAll))
    End Sub

    <Fact>
    Public Sub SaveString_ReadsBackIntoEachRowClass()
        For Each oType As Type In {GetType(xsInfo), GetType(VipTableInfo.cardInfo), GetType(csta0Info)}
            Dim oFrom As Object = Activator.CreateInstance(oType), oTo As Object = Activator.CreateInstance(oType)
            Dim oProps = oType.GetProperties().Where(Function(p) p.PropertyType Is GetType(InfoBase)).ToList()
            For Each p In oProps
                ' Each value is the field's own name followed by a comma and a number, so a
                ' swapped field or a value cut at the comma fails the check below.
                CType(p.GetValue(oFrom), InfoBase).value = p.Name & ", 1.5"
            Next
            ' "*" saves every field, and SetValueFromString parses the string back into the empty
            ' instance.
            IxdeTroTools.SetValueFromString(IxdeTroTools.GetSaveString(oFrom, "*"), oTo)
            Assert.All(oProps, Sub(p) Assert.Equal(p.Name & ", 1.5", CType(p.GetValue(oTo), InfoBase).value))
        Next
        Dim oXs As New xsInfo
        oXs.spno.value = "A1"
        oXs.mc.value = "Cola"
        ' A field list saves just those fields, in the list's order, as name=value pairs joined by
        ' commas.
        Assert.Equal("spno=A1,mc=Cola", IxdeTroTools.GetSaveString(oXs, "spno,mc"))
    End Sub

    <Fact>
    Public Sub Logs_ErrorAndAlipayTracesGoToTheDaysFiles()
        ' A fresh id keeps these entries apart from everything else in the same day's shared log
        ' files. The yyyyMMdd day names both the folder and the file.
        Dim sId As String = Guid.NewGuid().ToString("N"), sDay As String = Format(Date.Now, "yyyyMMdd")
        XsSetInfo.WriteError(New ApplicationException("outer " & sId, New IOException("inner " & sId)), "ctx " & sId)
        XsSetInfo.WriteAliPay("pay " & sId)
        Dim sApp As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
        Dim sLog As String = File.ReadAllText(Path.GetFullPath(sApp & "Log\" & sDay & "\" & sDay & ".Log"), Encoding.Default)
        ' The context text comes first, then a CRLF and the error marker.
        Assert.Contains("ctx " & sId & vbCrLf & "[Error:]", sLog)
        ' The exception and its inner exception are written as numbered levels 1 and 2, one after
        ' the other.
        Assert.Contains("[1级错误描述]outer " & sId & vbCrLf & "[2级错误描述]inner " & sId, sLog)
        ' Alipay traces go to their own <day>_AliPay.Log under Alipay\<day>, with the text after a
        ' colon.
        Assert.Contains(":pay " & sId, File.ReadAllText(Path.GetFullPath(sApp & "Alipay\" & sDay & "\" & sDay & "_AliPay.Log"), Encoding.Default))
    End Sub

    <Fact>
    Public Sub CancelAudit_WritesTheRowLocallyAndToTheSharedStore_BadAmountWritesNone()
        ' The padding and the thousands separator are accepted, and the amount is stored as
        ' 1234.5.
        oSet.Make_Xs_Canc("删除商品", "Cola 330ml", " 1,234.50 ")
        ' A non-numeric amount throws FormatException, and Single below proves it left no row in
        ' either store.
        Assert.Throws(Of FormatException)(Sub() oSet.Make_Xs_Canc("删除商品", "Chips", "abc"))
        For Each eMode In {IAccSqliteInterFace.E_SetMode.Local_M, IAccSqliteInterFace.E_SetMode.Cloud_M}
            oSet.AccXs.SetMode(eMode)
            Dim oRow As DataRow = oSet.AccXs.GetDataTable("select sc, jqh, canc_mode, canc_ms, je, server_date, server_time from xs_canc", "t").Rows.Cast(Of DataRow).Single
            ' sc 0001 and jqh 01 come from the till, followed by the reason, the description, the
            ' parsed amount and today's date as yyyy-MM-dd.
            Assert.Equal("0001|01|删除商品|Cola 330ml|1234.5|" & Format(Date.Now, "yyyy-MM-dd"), String.Join("|", oRow.ItemArray.Take(6)))
            Assert.Matches("^\d\d:\d\d:\d\d$", oRow(6).ToString) ' the store's own date and time
        Next
    End Sub

    <Fact>
    Public Sub Speech_SpeaksTheSaleOnlyBetweenInitAndKill()
        Dim sLog As String = Path.Combine(sBase, "Speech.Log")
        ' Speech.Log is shared across runs, so only what this test appends after the old length is
        ' checked.
        Dim nOld As Integer = If(File.Exists(sLog), File.ReadAllText(sLog).Length, 0)
        XsSetInfo.Init_Speech()
        Sell("00000001")
        XsSetInfo.Kill_Reader()
        Sell("00000002")
        ' Only the sale between Init_Speech and Kill_Reader is spoken: the tail names one item and
        ' 3.5, and nothing for the later 00000002 follows it.
        Assert.EndsWith(" (1种商品,合计:3.5元" & Environment.NewLine, File.ReadAllText(sLog).Substring(nOld))
    End Sub

    <Fact>
    Public Sub WebAppCommand_PostsTheTillsContextAndSellsTheReturnedItems_ElseShowsTheMessage()
        File.WriteAllText(oSet.XsUse.Para.WcfParaSetupFile, "[WebApi]" & vbLf & "AppId=A1" & vbLf & "AppSecret=S")
        ' Port 0 lets the system pick a free port. The TcpListener is stopped at once so that
        ' HttpListener can take that port.
        Dim oTcp As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oTcp.Start()
        Dim sUrl As String = "http://127.0.0.1:" & CType(oTcp.LocalEndpoint, IPEndPoint).Port & "/app/"
        oTcp.Stop()
        Dim sPosted As String = "", sShown As String = ""
        AddHandler oSet.ShowVipFormFix, Sub(sTitle, sShow, sMode, dClose) sShown = sTitle & ":" & sShow
        Using oListener As New HttpListener()
            oListener.Prefixes.Add(sUrl)
            oListener.Start()
            ' Two replies are served in turn. The first is OK, and its tag_data is itself a JSON
            ' string holding one order of 2 units of 00000002; the second is ERR with a message.
            For Each sReply As String In {"{""r_code"":""OK"",""tag_data"":""[{\""order_sl\"":2,\""spno\"":\""00000002\""}]""}", "{""r_code"":""ERR"",""r_msg"":""no order""}"}
                ' Exactly one request is served per reply: the posted body is kept, the reply
                ' written and the response closed so the till's call can return.
                Dim oServe = Threading.Tasks.Task.Run(Sub()
                                                          Dim oCtx As HttpListenerContext = oListener.GetContext()
                                                          sPosted = New StreamReader(oCtx.Request.InputStream).ReadToEnd()
                                                          Dim b() As Byte = Encoding.UTF8.GetBytes(sReply)
                                                          oCtx.Response.OutputStream.Write(b, 0, b.Length)
                                                          oCtx.Response.Close()
                                                      End Sub)
                oSet.Run_Public_Do("", sUrl & "?c=G_SCNB_O&od=7")
                ' The request must be served within 5 seconds; otherwise the task is still blocked
                ' in GetContext.
                Assert.True(oServe.Wait(5000))
            Next
        End Using
        ' sPosted holds the second post, and TimeStamp changes with each call, so only the fixed
        ' start and end are compared.
        Assert.StartsWith("c=G_SCNB_O&od=7&Appid=A1&DeviceId=&TimeStamp=", sPosted)
        Assert.EndsWith("&WhoCall=POS&no1=0001&jqh=01&sky=001&lsh=" & oSet.XsUse.Lsh & "&ny=" & oSet.XsUse.Ny & "&userId=SEAPOS", sPosted)
        ' The OK reply sold one line, 00000002 at quantity 2 taken from order_sl; the ERR reply
        ' added none.
        Assert.Equal("00000002 2", String.Join(",", oSet.XsItems.Select(Function(x) x.Xs.spno.value & " " & CDec(x.Xs.xssl.value))))
        Assert.Equal("辅助销售:no order", sShown)
    End Sub

    <Fact>
    Public Sub MarginCheck_RefusesAnItemSoldBelowItsMargin()
        ' Both fields are set on every row of sc0, yet only 00000001 is refused, so the outcome
        ' differs by item.
        oSet.Acc.RunSqlIud("update sc0 set ifjczk = 'Y', mlldq = 2")
        oSet.XsUse.Text = "00000001"
        Assert.NotEqual("OK", oSet.AddSp())
        Sell("00000002")
        Assert.Equal(1, oSet.XsItems.Count)
    End Sub
End Class
