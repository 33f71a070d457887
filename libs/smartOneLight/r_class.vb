Imports MicrocodeShared.MicrocodeStrIoClass
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace smartOneLight

    ''' <summary>
    ''' A server's reply: r_code ("OK" when the request was done), r_msg (the server's message), r_v
    ''' (a single value) and tag_data (data as text, e.g. a table as JSON). A reply is a JSON object;
    ''' besides those four it may carry other named values, read with getValue.
    ''' </summary>
    <Serializable()>
    Public Class r_class
        Public r_code As String = ""
        Public r_msg As String = ""
        Public r_v As String = ""
        Public tag_data As String
        Private _Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Reads the reply text sReply. Text that is not a JSON object gives r_code "ERR"
        ''' with the text (or a note that there was none) as r_msg.</summary>
        Public Sub setValue(ByVal sReply As String)
            _Values.Clear()
            Dim oJson As JObject
            Try
                oJson = JObject.Parse(GetS.CVT(sReply))
            Catch ex As JsonException
                r_code = "ERR"
                r_msg = If(GetS.CVT(sReply) = "", "服务器没有返回数据", sReply)
                r_v = ""
                tag_data = Nothing
                Return
            End Try
            For Each oProp As JProperty In oJson.Properties()
                Select Case oProp.Value.Type
                    Case JTokenType.Null
                    Case JTokenType.String
                        _Values(oProp.Name) = oProp.Value.ToString()
                    Case Else
                        _Values(oProp.Name) = oProp.Value.ToString(Formatting.None)
                End Select
            Next
            r_code = getValue("r_code")
            r_msg = getValue("r_msg")
            r_v = getValue("r_v")
            tag_data = If(_Values.ContainsKey("tag_data"), _Values("tag_data"), Nothing)
        End Sub

        ''' <summary>The named value sName of the reply read by setValue, or "".</summary>
        Public Function getValue(ByVal sName As String) As String
            Dim s As String = Nothing
            If _Values IsNot Nothing AndAlso _Values.TryGetValue(sName, s) Then Return s
            Return ""
        End Function

        Public Function Copy() As r_class
            Dim o As r_class = CType(MemberwiseClone(), r_class)
            o._Values = New Dictionary(Of String, String)(If(_Values, New Dictionary(Of String, String)), StringComparer.OrdinalIgnoreCase)
            Return o
        End Function
    End Class
End Namespace
