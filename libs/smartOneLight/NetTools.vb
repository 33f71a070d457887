Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace smartOneLight

    ''' <summary>Helpers for web addresses and for the till's own network name.</summary>
    Public NotInheritable Class NetTools

        ''' <summary>Whether sText is an http or https address with a host. With bMustHttp False an
        ''' address without "scheme://" (e.g. "shop.example.com/a?c=1") counts too.</summary>
        Public Shared Function check_is_Web_Address(ByVal sText As String, ByVal bMustHttp As Boolean) As Boolean
            Dim s As String = GetS.CVT(sText).Trim()
            If Not bMustHttp AndAlso Not s.Contains("://") Then s = "http://" & s
            Dim oUri As Uri = Nothing
            If Not Uri.TryCreate(s, UriKind.Absolute, oUri) Then Return False
            Return (oUri.Scheme = Uri.UriSchemeHttp OrElse oUri.Scheme = Uri.UriSchemeHttps) AndAlso oUri.Host <> ""
        End Function

        ''' <summary>The decoded value of the parameter sName of the address's query ("" when it has none).</summary>
        Public Shared Function get_web_address_ParaValue(ByVal sUrl As String, ByVal sName As String) As String
            Return GetS.CVT(HttpUtility.ParseQueryString(get_web_All_Para(sUrl, False))(sName))
        End Function

        ''' <summary>The address without its query and fragment; with bWithPath False only
        ''' "scheme://host[:port]/".</summary>
        Public Shared Function get_web_address_RootPath(ByVal sUrl As String, ByVal bWithPath As Boolean) As String
            Dim s As String = GetS.CVT(sUrl).Trim()
            Dim n As Integer = s.IndexOfAny({"?"c, "#"c})
            If n >= 0 Then s = s.Substring(0, n)
            If bWithPath Then Return s
            Return New Uri(s).GetLeftPart(UriPartial.Authority) & "/"
        End Function

        ''' <summary>The query of the address as written (still encoded), without the fragment; with
        ''' bWithMark the leading "?" is kept. "" when there is no query.</summary>
        Public Shared Function get_web_All_Para(ByVal sUrl As String, ByVal bWithMark As Boolean) As String
            Dim s As String = GetS.CVT(sUrl).Trim()
            Dim n As Integer = s.IndexOf("#"c)
            If n >= 0 Then s = s.Substring(0, n)
            n = s.IndexOf("?"c)
            If n < 0 OrElse n = s.Length - 1 Then Return ""
            Return If(bWithMark, s.Substring(n), s.Substring(n + 1))
        End Function

        ''' <summary>The till's first IPv4 address on a working network card that is not loopback, or
        ''' 127.0.0.1.</summary>
        Public Shared Function getLocalIp() As String
            Try
                For Each oNic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    If oNic.OperationalStatus <> OperationalStatus.Up OrElse oNic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                    For Each oAddr As UnicastIPAddressInformation In oNic.GetIPProperties().UnicastAddresses
                        If oAddr.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(oAddr.Address) Then Return oAddr.Address.ToString()
                    Next
                Next
            Catch ex As Exception
            End Try
            Return "127.0.0.1"
        End Function

        ''' <summary>The client's machine name and IP address joined by sSplit; "" for either takes
        ''' this till's own. Commas are taken out, as the result goes into comma-separated requests.</summary>
        Public Shared Function getClientInfo(ByVal sName As String, ByVal sIp As String, ByVal sSplit As String) As String
            If GetS.CVT(sName) = "" Then sName = Environment.MachineName
            If GetS.CVT(sIp) = "" Then sIp = getLocalIp()
            Return (sName & sSplit & sIp).Replace(",", "")
        End Function
    End Class

    Public NotInheritable Class Web_Tools

        ''' <summary>
        ''' POSTs sData (UTF-8; form-encoded, or JSON when bJson) to sUrl and returns the reply body.
        ''' nTimeOut is in milliseconds (0 or less: the default of 100 s). Network errors, HTTP error
        ''' statuses and timeouts throw (WebException).
        ''' </summary>
        Public Shared Function PostUrlData(ByVal sUrl As String, ByVal sData As String, ByVal bJson As Boolean, ByVal nTimeOut As Integer) As String
            Dim oReq As HttpWebRequest = CType(WebRequest.Create(sUrl), HttpWebRequest)
            oReq.Method = "POST"
            oReq.ContentType = If(bJson, "application/json; charset=utf-8", "application/x-www-form-urlencoded; charset=utf-8")
            If nTimeOut > 0 Then
                oReq.Timeout = nTimeOut
                oReq.ReadWriteTimeout = nTimeOut
            End If
            Dim bData() As Byte = Encoding.UTF8.GetBytes(GetS.CVT(sData))
            oReq.ContentLength = bData.Length
            Using oStream As Stream = oReq.GetRequestStream()
                oStream.Write(bData, 0, bData.Length)
            End Using
            Using oResp As WebResponse = oReq.GetResponse(), oReader As New StreamReader(oResp.GetResponseStream(), Encoding.UTF8)
                Return oReader.ReadToEnd()
            End Using
        End Function
    End Class
End Namespace
