Imports System.IO
Imports System.Text

Namespace MicrocodeShared.MicrocodeStrIoClass

    ''' <summary>
    ''' String helpers and INI file access. INI files are plain text, read and written as UTF-8,
    ''' so section and key names may be Chinese; names match without regard to case, as on Windows.
    ''' </summary>
    Public NotInheritable Class GetS

        ''' <summary>Reads one key; a missing file, section or key gives sDefault.</summary>
        Public Shared Function RIni(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
            Dim oLines As List(Of String) = IniFile.ReadLines(sFile)
            Dim nLine As Integer = IniFile.FindKey(oLines, sSection, sKey)
            If nLine < 0 Then Return sDefault
            Dim sLine As String = oLines(nLine)
            Return sLine.Substring(sLine.IndexOf("="c) + 1).Trim()
        End Function

        ''' <summary>Writes one key, creating the file and the section when they are missing.</summary>
        Public Shared Sub WIni(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As Object)
            Dim oLines As List(Of String) = IniFile.ReadLines(sFile)
            Dim sLine As String = sKey & "=" & CVT(sValue)
            Dim nLine As Integer = IniFile.FindKey(oLines, sSection, sKey)
            If nLine >= 0 Then
                oLines(nLine) = sLine
            Else
                Dim nSection As Integer = IniFile.FindSection(oLines, sSection)
                If nSection < 0 Then
                    oLines.Add("[" & sSection & "]")
                    oLines.Add(sLine)
                Else
                    oLines.Insert(IniFile.SectionEnd(oLines, nSection), sLine)
                End If
            End If
            Dim sDir As String = Path.GetDirectoryName(Path.GetFullPath(sFile))
            If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            File.WriteAllLines(sFile, oLines, New UTF8Encoding(False))
        End Sub

        ''' <summary>Left-pads a number with sChar to nLen characters: AutoBh("12", "0", 6) gives "000012".</summary>
        Public Shared Function AutoBh(ByVal sBh As String, ByVal sChar As String, ByVal nLen As Integer) As String
            Return BcString(CVT(sBh).Trim(), nLen, sChar)
        End Function

        ''' <summary>Pads sString to iCd characters with sChar, on the left ("Q") or on the right.</summary>
        Public Shared Function BcString(ByVal sString As String, ByVal iCd As Integer, Optional ByVal sChar As String = "0", Optional ByVal sQh As String = "Q") As String
            Dim sReturn As String = CVT(sString)
            If sChar = "" Then Return sReturn
            While sReturn.Length < iCd
                If sQh = "Q" Then sReturn = sChar & sReturn Else sReturn = sReturn & sChar
            End While
            Return sReturn
        End Function

        ''' <summary>The number of parts of sString split by sSplit; an empty string has none.</summary>
        Public Shared Function GetAll(ByVal sString As String, ByVal sSplit As String) As Integer
            If CVT(sString) = "" Then Return 0
            Return Split(sString, sSplit).Length
        End Function

        ''' <summary>The nIndex-th part (from 1) of sString split by sSplit, or "" past the end.</summary>
        Public Shared Function Getstring(ByVal sString As String, ByVal nIndex As Integer, ByVal sSplit As String) As String
            If CVT(sString) = "" Then Return ""
            Dim sParts() As String = Split(sString, sSplit)
            If nIndex < 1 OrElse nIndex > sParts.Length Then Return ""
            Return sParts(nIndex - 1)
        End Function

        ''' <summary>A value as a number: Nothing, DBNull and text that is not a number give 0.</summary>
        Public Shared Function CNT(ByVal o As Object) As Decimal
            If o Is Nothing OrElse IsDBNull(o) Then Return 0
            Dim n As Decimal
            If Decimal.TryParse(o.ToString().Trim(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, n) Then Return n
            Return CDec(Val(o.ToString()))
        End Function

        ''' <summary>A value as text: Nothing and DBNull give "".</summary>
        Public Shared Function CVT(ByVal o As Object) As String
            If o Is Nothing OrElse IsDBNull(o) Then Return ""
            Return o.ToString()
        End Function

        ''' <summary>A new id that no other row gets: 32 hex digits.</summary>
        Public Shared Function GetUniqueId() As String
            Return Guid.NewGuid().ToString("N")
        End Function
    End Class

    ''' <summary>Lists the keys of an INI section in file order.</summary>
    Public NotInheritable Class Ini

        Public Shared Function NumKeys(ByVal sFile As String, ByVal sSection As String) As Integer
            Return IniFile.Keys(sFile, sSection).Count
        End Function

        ''' <summary>The name of the key at nIndex (from 0) of the section, or "" past the end.</summary>
        Public Shared Function GetKey(ByVal sFile As String, ByVal sSection As String, ByVal nIndex As Integer) As String
            Dim oKeys As List(Of String) = IniFile.Keys(sFile, sSection)
            If nIndex < 0 OrElse nIndex >= oKeys.Count Then Return ""
            Return oKeys(nIndex)
        End Function
    End Class

    Friend Module IniFile

        Function ReadLines(ByVal sFile As String) As List(Of String)
            If String.IsNullOrEmpty(sFile) OrElse Not File.Exists(sFile) Then Return New List(Of String)
            Return File.ReadAllLines(sFile, Encoding.UTF8).ToList()
        End Function

        Function SectionName(ByVal sLine As String) As String
            Dim s As String = sLine.Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then Return s.Substring(1, s.Length - 2).Trim()
            Return Nothing
        End Function

        Function FindSection(ByVal oLines As List(Of String), ByVal sSection As String) As Integer
            For i As Integer = 0 To oLines.Count - 1
                If String.Equals(SectionName(oLines(i)), sSection.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>The line after the last key line of the section that starts at nSection.</summary>
        Function SectionEnd(ByVal oLines As List(Of String), ByVal nSection As Integer) As Integer
            Dim nEnd As Integer = nSection + 1
            For i As Integer = nSection + 1 To oLines.Count - 1
                If SectionName(oLines(i)) IsNot Nothing Then Exit For
                If oLines(i).Trim() <> "" Then nEnd = i + 1
            Next
            Return nEnd
        End Function

        Function KeyName(ByVal sLine As String) As String
            Dim s As String = sLine.Trim()
            If s = "" OrElse s.StartsWith(";") OrElse s.IndexOf("="c) <= 0 Then Return Nothing
            Return s.Substring(0, s.IndexOf("="c)).Trim()
        End Function

        Function FindKey(ByVal oLines As List(Of String), ByVal sSection As String, ByVal sKey As String) As Integer
            Dim nSection As Integer = FindSection(oLines, sSection)
            If nSection < 0 Then Return -1
            For i As Integer = nSection + 1 To oLines.Count - 1
                If SectionName(oLines(i)) IsNot Nothing Then Exit For
                If String.Equals(KeyName(oLines(i)), sKey.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Function Keys(ByVal sFile As String, ByVal sSection As String) As List(Of String)
            Dim oKeys As New List(Of String)
            Dim oLines As List(Of String) = ReadLines(sFile)
            Dim nSection As Integer = FindSection(oLines, sSection)
            If nSection < 0 Then Return oKeys
            For i As Integer = nSection + 1 To oLines.Count - 1
                If SectionName(oLines(i)) IsNot Nothing Then Exit For
                Dim sKey As String = KeyName(oLines(i))
                If sKey IsNot Nothing Then oKeys.Add(sKey)
            Next
            Return oKeys
        End Function
    End Module
End Namespace
