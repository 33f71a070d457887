Imports System.IO
Imports System.Text
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace smartOneLight

    ''' <summary>
    ''' General helpers: settings, yes/no values, code lists, log files and message boxes. A Module,
    ''' so that files importing smartOneLight may call its members unqualified.
    ''' </summary>
    Public Module Tools

        ''' <summary>Root folder of the log files; the program's folder\Log unless the caller sets it.</summary>
        Public LogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")

        Private ReadOnly oRnd As New Random()

        ''' <summary>Reads one key of an INI file (GetS.RIni): a missing file, section or key gives sDefault.</summary>
        Public Function RIni(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
            Return GetS.RIni(sFile, sSection, sKey, sDefault)
        End Function

        ''' <summary>True for Y, YES, TRUE, T and 1 in any case; anything else (N, 0, "", Nothing) is False.</summary>
        Public Function isTrue(ByVal sValue As String) As Boolean
            Select Case UCase(GetS.CVT(sValue))
                Case "Y", "YES", "TRUE", "T", "1"
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Whether sNo is in the list sList of store (or other) numbers, split by "," or "|". "ALL" or "ALL_" in the
        ''' list takes every number; "a-b" takes the numbers from a to b; numbers compare by value, so
        ''' "3" and "0003" are the same; other entries compare as text without regard to case. An
        ''' empty list takes none.
        ''' </summary>
        Public Function CheckScInList(ByVal sList As String, ByVal sNo As String) As Boolean
            Dim sCheck As String = GetS.CVT(sNo).Trim()
            For Each sItem As String In GetS.CVT(sList).Split(","c, "|"c)
                sItem = sItem.Trim()
                If sItem = "" Then Continue For
                If String.Equals(sItem, "ALL", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sItem, "ALL_", StringComparison.OrdinalIgnoreCase) Then Return True
                Dim nDash As Integer = sItem.IndexOf("-"c, 1)
                If nDash > 0 AndAlso IsNumeric(sItem.Substring(0, nDash)) AndAlso IsNumeric(sItem.Substring(nDash + 1)) Then
                    If IsNumeric(sCheck) AndAlso Val(sCheck) >= Val(sItem.Substring(0, nDash)) AndAlso Val(sCheck) <= Val(sItem.Substring(nDash + 1)) Then Return True
                ElseIf IsNumeric(sItem) AndAlso IsNumeric(sCheck) Then
                    If Val(sItem) = Val(sCheck) Then Return True
                ElseIf String.Equals(sItem, sCheck, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Whether the item code sSpno is in the product group list sGroups: the entries of
        ''' CheckScInList, plus "prefix*" for every code that starts with prefix.</summary>
        Public Function checkInSpGroup(ByVal sGroups As String, ByVal sSpno As String) As Boolean
            Dim sCheck As String = GetS.CVT(sSpno).Trim()
            For Each sItem As String In GetS.CVT(sGroups).Split(","c)
                sItem = sItem.Trim()
                If sItem.Length > 1 AndAlso sItem.EndsWith("*") AndAlso sCheck.StartsWith(sItem.TrimEnd("*"c), StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return CheckScInList(sGroups, sCheck)
        End Function

        ''' <summary>The value of sName in text such as "ID=5,pid=7" (items split by sSplit, name and
        ''' value by sEq; names without regard to case), or sDefault.</summary>
        Public Function getPropertyValue_User(ByVal sText As String, ByVal sName As String, ByVal sSplit As String, ByVal sEq As String, ByVal sDefault As String) As String
            For Each sItem As String In Split(GetS.CVT(sText), sSplit)
                Dim n As Integer = sItem.IndexOf(sEq, StringComparison.Ordinal)
                If n > 0 AndAlso String.Equals(sItem.Substring(0, n).Trim(), sName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return sItem.Substring(n + sEq.Length).Trim()
                End If
            Next
            Return sDefault
        End Function

        ''' <summary>The error as text for a log: sText, the exception's type and message, the inner
        ''' exception's message and the stack trace.</summary>
        Public Function get_Error_message(ByVal ex As Exception, ByVal sText As String) As String
            Dim s As New StringBuilder()
            If GetS.CVT(sText) <> "" Then s.AppendLine(sText)
            s.Append(ex.GetType().Name).Append(": ").AppendLine(ex.Message)
            If ex.InnerException IsNot Nothing Then s.AppendLine(ex.InnerException.Message)
            s.Append(ex.StackTrace)
            Return s.ToString()
        End Function

        ''' <summary>
        ''' Appends a time-stamped line to LogPath\sKind\yyyyMMdd\sBz.Log (UTF-8). When the file has
        ''' grown past nMaxSize bytes it is moved to sBz.Log.old and a new one is begun. A log that
        ''' can't be written is given up silently: logging never stops a sale.
        ''' </summary>
        Public Sub Write_Log(ByVal sText As String, ByVal sBz As String, ByVal nMaxSize As Long, ByVal sKind As String)
            Try
                Dim sDir As String = Path.Combine(LogPath, If(GetS.CVT(sKind) = "", "APP", sKind), Date.Now.ToString("yyyyMMdd"))
                Directory.CreateDirectory(sDir)
                Dim sFile As String = Path.Combine(sDir, If(GetS.CVT(sBz) = "", "Log", sBz) & ".Log")
                If nMaxSize > 0 AndAlso File.Exists(sFile) AndAlso New FileInfo(sFile).Length > nMaxSize Then
                    If File.Exists(sFile & ".old") Then File.Delete(sFile & ".old")
                    File.Move(sFile, sFile & ".old")
                End If
                File.AppendAllText(sFile, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & sText & Environment.NewLine, New UTF8Encoding(False))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Writes sText to the error log LogPath\Error\yyyyMMdd\sBz.Log.</summary>
        Public Sub WriteError(ByVal sText As String, ByVal sBz As String)
            Write_Log(sText, If(GetS.CVT(sBz) = "", "Error", sBz), 1024000, "Error")
        End Sub

        ''' <summary>Writes the exception, after sText, to the error log LogPath\Error\yyyyMMdd\Error.Log.</summary>
        Public Sub WriteError(ByVal ex As Exception, ByVal sText As String)
            WriteError(get_Error_message(ex, sText), "Error")
        End Sub

        ''' <summary>Shows the exception's message (after sText) in a message box.</summary>
        Public Sub ShowErr(ByVal ex As Exception, Optional ByVal sText As String = "")
            MessageBox.Show(If(GetS.CVT(sText) = "", "", sText & vbCrLf) & ex.Message, "系统提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>Shows sText in a message box titled sTitle.</summary>
        Public Sub ShowMsg(ByVal sText As String, ByVal sTitle As String)
            MessageBox.Show(sText, If(GetS.CVT(sTitle) = "", "系统提示", sTitle))
        End Sub

        ''' <summary>nLen random letters and digits; nSeed 0 takes the shared generator, any other
        ''' value a generator seeded with it (the same text each time).</summary>
        Public Function getRndString(ByVal nLen As Integer, ByVal nSeed As Integer) As String
            Return RndText("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz", nLen, nSeed)
        End Function

        Friend Function RndText(ByVal sChars As String, ByVal nLen As Integer, ByVal nSeed As Integer) As String
            Dim s As New StringBuilder()
            Dim o As Random = If(nSeed = 0, oRnd, New Random(nSeed))
            SyncLock o
                For i As Integer = 1 To nLen
                    s.Append(sChars(o.Next(sChars.Length)))
                Next
            End SyncLock
            Return s.ToString()
        End Function
    End Module
End Namespace
