Imports System.Text.RegularExpressions
Imports MicrocodeShared.MicrocodeStrIoClass

Friend  Module GlobalTools
    ''' <summary>
    ''' Splits a "quantity*code" entry. With no separator, sP becomes "1" and the whole string is
    ''' the code. The code is always left-padded with "0" to 8 width units. Example: "3*123" gives
    ''' sP "3" and sV "00000123". Any exception, including a Nothing input, is only shown in a
    ''' message box, so sP and sV may be left unset.
    ''' </summary>
    Public Sub GetCxPv(ByVal sString As String, ByRef sP As String, ByRef sV As String, Optional ByVal sSplit As String = "*")
        Dim [iS] As Integer = 0
        Try
            [iS] = sString.IndexOf(sSplit)
            If [iS] <= -1 Then
                sV = BcString(sString, 8, "0")
                sP = "1"
                Return
            End If
            sP = Mid(sString, 1, [iS]).Trim()
            ' Mid is 1-based, so iS + 2 skips exactly one separator character. The requested
            ' length runs past the end, and Mid clamps it.
            sV = Mid(sString, [iS] + 2, sString.Length - [iS]).Trim()

            sV = BcString(sV, 8, "0")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Function StringToList(sString As String, Optional ByVal sSplit As String = ",") As List(Of String)
        Return sString.Split(sSplit).ToList()
    End Function
    ''' <summary>
    ''' Expands a comma list into padded codes. An "a-b" item adds every integer from a to b
    ''' inclusive, "ALL_" is kept as written, and any other item goes through Val. Each entry is
    ''' padded to iBc by GetS.BcString. Example: "1-3,7" yields four entries for 1, 2, 3 and 7.
    ''' </summary>
    Public Function CoverStringToLong(ByVal sString As String, Optional ByVal iBc As Integer = 4) As List(Of String)
        Dim iFor As Integer
        Dim sValue As String = ""
        Dim sLeft As String = ""
        Dim sRight As String = ""
        Dim iAll As Integer
        Dim iAllT As Integer
        Dim iStart As Integer = 0
        Dim valueList As New List(Of String)
        iAll = GetS.GetAll(sString, ",")
        For iFor = 1 To iAll
            sValue = GetS.Getstring(sString, iFor, ",")
            iAllT = GetS.GetAll(sValue, "-")

            If iAllT > 1 Then
                sLeft = GetS.Getstring(sValue, 1, "-")
                sRight = GetS.Getstring(sValue, 2, "-")
                ' If a is greater than b, the loop adds nothing. Text after a second dash is
                ' ignored.
                For iStart = CInt(Val(sLeft)) To CInt(Val(sRight))
                    valueList.Add(GetS.BcString(iStart.ToString(), iBc))
                Next
            Else
                ' UCase makes "all_" match too, but it is added unchanged.
                If UCase(sValue) = "ALL_" Then
                    valueList.Add(GetS.BcString(sValue.ToString(), iBc))
                Else
                    ' Val turns non-numeric text into 0, so such an item becomes a padded zero.
                    valueList.Add(GetS.BcString(Val(sValue).ToString(), iBc))
                End If
            End If
        Next
        Return valueList
    End Function
    Public Function CheckStrInList(ByVal oList As List(Of String), ByVal sCheck As String) As Boolean
        If oList Is Nothing Then
            Return False
        End If
        ' This is a suffix match, so "000123" matches the entry "0123". An empty entry matches
        ' every check.
        Dim result = From name In oList
                     Where sCheck.EndsWith(name)

        If result.Count > 0 Then
            Return True
        End If

        Return False
    End Function
    Public Function CheckStrInList(ByVal sShortString As String, ByVal sCheck As String, Optional ByVal iBc As Integer = 4) As Boolean
        ' Only these exact-case values bypass the expansion and match everything.
        If sShortString = "ALL" Then
            Return True
        End If

        If sShortString = "ALL_" Then
            Return True
        End If
        Dim oList As List(Of String) = CoverStringToLong(sShortString, iBc)
        Return CheckStrInList(oList, sCheck)
    End Function
    ''' <summary>
    ''' Pads until hzlen reaches iCd, repeating sChar on the left when sQh is "Q" and on the right
    ''' otherwise. Longer strings are returned untruncated. Example: "123", 8, "0" gives "00000123".
    ''' </summary>
    Public Function BcString(ByVal sString As String, ByVal iCd As Integer, ByVal sChar As String, Optional ByVal sQh As String = "Q") As String
        Dim iFor, iLen As Integer
        iLen = hzlen(sString)
        Dim sReturn As String = sString
        For iFor = iLen To iCd - 1
            If sQh <> "Q" Then
                sReturn = sReturn + sChar
            Else
                sReturn = sChar + sReturn
            End If
        Next
        Return sReturn
    End Function
    Public Function hzlen(ByVal cname As String) As Integer
        ' Characters from U+4E00 to U+F900 count as two. For example, "ab中" measures 4.
        Dim cname2 As String = Regex.Replace(cname, "[\u4e00-\uf900]", "aa")
        Return cname2.Length
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function CsV(ByVal o As String) As String
        Dim agr As String
        If o Is Nothing Then
            agr = ""
        Else
            agr = CStr(o)
        End If
        ' Quotes are removed, not doubled, and Nothing becomes "''". Example: "O'Neil" gives
        ' "'ONeil'".
        agr = "'" + Replace(agr, "'", "") + "'"
        Return agr
    End Function

End Module
