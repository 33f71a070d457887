Imports MicrocodeShared.MicrocodeStrIoClass

Namespace IniGale

    ''' <summary>
    ''' An INI file read into sections and keys, in file order. The file is read as UTF-8 with the
    ''' same rules as GetS.RIni: section and key names match without regard to case, a key's value is
    ''' everything after its first "=", and lines starting with ";" are skipped.
    ''' </summary>
    Public Class IniGale
        Private ReadOnly _Sections As New List(Of IniSection)

        ''' <summary>Reads sFile; with bAppend False what was loaded before is dropped first. A
        ''' missing file loads nothing.</summary>
        Public Sub Load(ByVal sFile As String, ByVal bAppend As Boolean)
            If Not bAppend Then _Sections.Clear()
            Dim oSection As IniSection = Nothing
            For Each sLine As String In IniFile.ReadLines(sFile)
                Dim sName As String = IniFile.SectionName(sLine)
                If sName IsNot Nothing Then
                    oSection = GetSection(sName)
                    If oSection Is Nothing Then
                        oSection = New IniSection With {.Name = sName}
                        _Sections.Add(oSection)
                    End If
                    Continue For
                End If
                Dim sKey As String = IniFile.KeyName(sLine)
                If oSection Is Nothing OrElse sKey Is Nothing Then Continue For
                Dim sValue As String = sLine.Substring(sLine.IndexOf("="c) + 1).Trim()
                Dim oKey As IniSection.IniKey = oSection.Keys.Find(Function(k) String.Equals(k.Name, sKey, StringComparison.OrdinalIgnoreCase))
                If oKey Is Nothing Then
                    oSection.Keys.Add(New IniSection.IniKey With {.Name = sKey, .Value = sValue})
                Else
                    oKey.Value = sValue
                End If
            Next
        End Sub

        ''' <summary>The section of that name, or Nothing.</summary>
        Public Function GetSection(ByVal sName As String) As IniSection
            Return _Sections.Find(Function(s) String.Equals(s.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Class IniSection
            Public Property Name As String
            Public ReadOnly Property Keys As New List(Of IniKey)

            Public Class IniKey
                Public Property Name As String
                Public Property Value As String
            End Class
        End Class
    End Class
End Namespace
