Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports smartOneLight
Imports Xunit

''' <summary>The settings, list, address, reply and decoding rules the sale jobs rest on.</summary>
Public Class SmartOneLightTests

    <Fact>
    Public Sub IsTrue_Spellings()
        ' "y" and "true" pass beside "Y" and "YES", so case is ignored; empty text and Nothing
        ' count as false, not as an error.
        For Each s As String In {"Y", "y", "1", "YES", "true", "T"}
            Assert.True(Tools.isTrue(s), s)
        Next
        For Each s As String In {"N", "0", "", Nothing, "no", "2"}
            Assert.False(Tools.isTrue(s), s)
        Next
    End Sub

    <Fact>
    Public Sub Lists_AllRangesNumbersAndCategories()
        ' An "ALL_" list takes every store code.
        Assert.True(Tools.CheckScInList("ALL_", "0003"))
        ' Entries compare as numbers, so "0003" falls in the range 1-5 and "8" matches "0008"
        ' below; an empty list matches nothing.
        Assert.True(Tools.CheckScInList("1-5,8", "0003"))
        Assert.True(Tools.CheckScInList("1-5,0008", "8"))
        Assert.False(Tools.CheckScInList("1-5,8", "0006"))
        Assert.False(Tools.CheckScInList("", "0001"))
        ' A trailing star matches any code that starts with the text before it, here "1001".
        Assert.True(Tools.checkInSpGroup("1001*,2002", "10010002"))
        ' Spaces after the separator are trimmed and case is ignored, but an entry must match
        ' whole, so "A0" misses "A01".
        Assert.True(StringHelper.InList("A01, b02", "B02", ","))
        Assert.False(StringHelper.InList("A01", "A0", ","))
        ' A code matches when it starts with an entry ("010105" with "01"), and a code shorter
        ' than the entry misses.
        Assert.True(StringHelper.check_in_Zsp("01,0203", "010105"))
        Assert.False(StringHelper.check_in_Zsp("0203", "02"))
        ' With an empty source the given default "9600" comes back; the key lookup below also
        ' ignores case.
        Assert.Equal("9600", StringHelper.Getstring("", 1, ",", "9600"))
        Assert.Equal("5", Tools.getPropertyValue_User("ID=5,pid=7", "id", ",", "=", ""))
    End Sub

    <Fact>
    Public Sub UrlHelpers_OnAddressWithParameters()
        Dim sUrl As String = "http://shop.example.com:8080/api/pos.aspx?c=G_SCNB_O&name=a%20b#top"
        Assert.True(NetTools.check_is_Web_Address(sUrl, True))
        ' An address without a scheme, or with ftp, fails the web check.
        Assert.False(NetTools.check_is_Web_Address("ftp://shop.example.com/a", True))
        Assert.False(NetTools.check_is_Web_Address("shop.example.com/a", True))
        Assert.Equal("G_SCNB_O", NetTools.get_web_address_ParaValue(sUrl, "c"))
        ' Values come back percent-decoded, and a missing name gives "".
        Assert.Equal("a b", NetTools.get_web_address_ParaValue(sUrl, "name"))
        Assert.Equal("", NetTools.get_web_address_ParaValue(sUrl, "x"))
        ' True keeps the path up to the query, while False keeps only scheme, host and port with a
        ' closing slash.
        Assert.Equal("http://shop.example.com:8080/api/pos.aspx", NetTools.get_web_address_RootPath(sUrl, True))
        Assert.Equal("http://shop.example.com:8080/", NetTools.get_web_address_RootPath(sUrl, False))
        ' The query keeps its raw encoding, and the "#top" fragment is dropped.
        Assert.Equal("c=G_SCNB_O&name=a%20b", NetTools.get_web_All_Para(sUrl, False))
    End Sub

    <Fact>
    Public Sub DeAes_DecodesWhatWasEncoded()
        Dim sKey As String = "pay_key"
        Dim sStored As String
        Using oAes As Aes = Aes.Create()
            ' The key is the SHA-256 of the UTF-8 passphrase (32 bytes) and the IV its MD5 (16
            ' bytes), so DeAes must derive both the same way to read this text.
            oAes.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(sKey))
            oAes.IV = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(sKey))
            Dim b() As Byte = Encoding.UTF8.GetBytes("商户2088-私钥")
            sStored = Convert.ToBase64String(oAes.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
        Assert.Equal("商户2088-私钥", EnDe.EnDe.DeAes(sStored, sKey))
        Assert.Equal("", EnDe.EnDe.DeAes("", sKey))
        ' A wrong passphrase is expected to fail the padding check and throw.
        Assert.ThrowsAny(Of CryptographicException)(Function() EnDe.EnDe.DeAes(sStored, "other"))
    End Sub

    <Fact>
    Public Sub Reply_JsonAndTextForms()
        Dim o As New r_class()
        ' Numbers in the reply are read back as text, and Copy keeps the extra fields.
        o.setValue("{""r_code"":""OK"",""r_msg"":""done"",""print_string"":""line1"",""n"":3}")
        Assert.Equal("OK", o.r_code)
        Assert.Equal("line1", o.Copy().getValue("print_string"))
        Assert.Equal("3", o.getValue("n"))
        ' Text that isn't JSON becomes an "ERR" reply whose message is that text.
        o.setValue("server down")
        Assert.Equal("ERR", o.r_code)
        Assert.Equal("server down", o.r_msg)
        ' tag_data holds a JSON array as a string, so it is decoded a second time into a
        ' DataTable.
        Dim oRep As r_class = CType(JsonClass.JsonTools.Json_To_Object_super("{""r_code"":""OK"",""tag_data"":""[{\""spno\"":\""00000001\"",\""order_sl\"":2}]""}", GetType(r_class)), r_class)
        Dim dTab As DataTable = CType(JsonClass.JsonTools.Json_To_Object_super(oRep.tag_data, GetType(DataTable)), DataTable)
        Assert.Equal("00000001", dTab.Rows(0)("spno"))
    End Sub

    <Fact>
    Public Sub IniGale_ReadsSectionsAndValuesWithEquals()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".config")
        ' The ";" line is a comment, so the section holds a single key, and its value keeps every
        ' "=" after the first.
        File.WriteAllText(sFile, "[Tables]" & vbLf & "Sale_Fields=spno=编号,xssl=数量" & vbLf & ";x=1" & vbLf & "[paras]" & vbLf & "Head_Fields=sc=门店" & vbLf)
        Dim oIni As New IniGale.IniGale()
        oIni.Load(sFile, False)
        ' Section names are found regardless of case, and a missing section gives Nothing.
        Dim oKey As IniGale.IniGale.IniSection.IniKey = oIni.GetSection("tables").Keys.Single()
        Assert.Equal("Sale_Fields", oKey.Name)
        Assert.Equal("spno=编号,xssl=数量", oKey.Value)
        Assert.Null(oIni.GetSection("fixparas"))
    End Sub

    <Fact>
    Public Sub PostUrlData_PostsFormToListener()
        ' Port 0 lets the system pick a free port, and the listener is stopped so HttpListener can
        ' bind it.
        Dim oTcp As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oTcp.Start()
        Dim nPort As Integer = CType(oTcp.LocalEndpoint, IPEndPoint).Port
        oTcp.Stop()
        Using oListener As New HttpListener()
            oListener.Prefixes.Add("http://127.0.0.1:" & nPort & "/")
            oListener.Start()
            ' Serves a single request and echoes its method, path and UTF-8 body.
            Dim oServe = Threading.Tasks.Task.Run(
                Sub()
                    Dim oCtx As HttpListenerContext = oListener.GetContext()
                    Dim sBody As String = New StreamReader(oCtx.Request.InputStream, Encoding.UTF8).ReadToEnd()
                    Dim b() As Byte = Encoding.UTF8.GetBytes(oCtx.Request.HttpMethod & " " & oCtx.Request.Url.AbsolutePath & " " & sBody)
                    oCtx.Response.OutputStream.Write(b, 0, b.Length)
                    oCtx.Response.Close()
                End Sub)
            ' The query is left out of AbsolutePath, and the form body must arrive unchanged,
            ' Chinese text included.
            Dim sReply As String = Web_Tools.PostUrlData("http://127.0.0.1:" & nPort & "/api?x=1", "c=G&名=值", False, 5000)
            oServe.Wait(5000)
            Assert.Equal("POST /api c=G&名=值", sReply)
        End Using
    End Sub
End Class
