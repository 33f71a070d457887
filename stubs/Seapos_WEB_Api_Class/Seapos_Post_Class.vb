' Stand-in for the client of the head office's web API: it signs the till's requests from its settings files; the caller posts them (smartOneLight.Web_Tools) to the address it gives.
Imports System.Security.Cryptography
Imports System.Text
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace Seapos_WEB_Api_Class

    ''' <summary>The app's identity at the web API, from section [WebApi] (AppId, AppSecret) of the
    ''' parameter INI file.</summary>
    Public Class App_Info
        Public AppId As String = ""
        Public AppSecret As String = ""

        Public Sub Get_AppSecret_AppId(ByVal sParaFile As String)
            AppId = GetS.RIni(sParaFile, "WebApi", "AppId", "")
            AppSecret = GetS.RIni(sParaFile, "WebApi", "AppSecret", "")
        End Sub
    End Class

    ''' <summary>The till's identity, from section [WebApi] key DevicesId of the client INI file.</summary>
    Public Class User_Info
        Public DevicesId As String = ""

        Public Sub Set_Info_From_Ini(ByVal sFile As String)
            DevicesId = GetS.RIni(sFile, "WebApi", "DevicesId", "")
        End Sub
    End Class

    ''' <summary>
    ''' Signs a request. Make_Sign sets timestamp (Unix seconds, UTC), Commond (the signing method,
    ''' "HMAC-SHA256") and content (the signature: lower-case hex HMAC-SHA256, keyed with the UTF-8
    ''' AppSecret, of the UTF-8 text "Appid=&lt;AppId&gt;&amp;DeviceId=&lt;DevicesId&gt;&amp;TimeStamp=&lt;timestamp&gt;").
    ''' The server checks content against the same text built from the fields it is sent.
    ''' </summary>
    Public Class Seapos_Post_Class
        Public AppInfo As New App_Info
        Public UserInfo As User_Info
        Public timestamp As String = ""
        Public Commond As String = ""
        Public content As String = ""

        Public Sub Make_Sign(ByVal oUser As User_Info)
            timestamp = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds).ToString()
            Commond = "HMAC-SHA256"
            Dim sText As String = "Appid=" & AppInfo.AppId & "&DeviceId=" & If(oUser Is Nothing, "", oUser.DevicesId) & "&TimeStamp=" & timestamp
            Using oHmac As New HMACSHA256(Encoding.UTF8.GetBytes(AppInfo.AppSecret))
                content = BitConverter.ToString(oHmac.ComputeHash(Encoding.UTF8.GetBytes(sText))).Replace("-", "").ToLowerInvariant()
            End Using
        End Sub
    End Class
End Namespace
