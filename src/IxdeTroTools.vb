Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions
Imports seaPosTableInfo
Imports MicrocodeShared


''' <summary>
''' Starts a window drag through user32 calls, loads a print layout from XML, and converts between
''' objects and comma-separated "name=value" text. On loading, GetPv splits each pair and
''' ReplaceParaFan turns "|" back into commas. The pair then goes to a setter for InfoBase
''' properties, plain fields, typed properties or DataRow columns. On saving, the code walks
''' properties or fields and passes each value through ReplacePara so commas become "|". It then
''' joins the pairs with commas, so text written by the Get methods can be read back by the Set
''' methods.
''' </summary>
Public Module IxdeTroTools

#Region "窗体拖动"
    ' 用于拖动窗体(没有Title的窗体)

    Public Const WM_SYSCOMMAND As Integer = &H112
    Public Const SC_MOVE = &HF010
    Public Const HTCAPTION = 2
    <DllImport("user32.dll")> _
    Public Function SendMessage(ByVal hwnd As IntPtr, _
                                    ByVal wMsg As Integer, ByVal wParam As Integer, _
                                ByVal lParam As Integer) _
           As Boolean
    End Function
    <DllImport("user32.dll")> _
    Public Function ReleaseCapture() _
           As Boolean
    End Function
    ''' <summary>
    ''' Call from a mouse-down handler with the form's Handle. The mouse capture is released first
    ''' so the system move started by the message can take over the mouse until the button is let
    ''' go.
    ''' </summary>
    Public Sub DropForm_No_Title(ByVal ptr_Handle As IntPtr)
        '放在窗体上触发
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub ' user32 exists only on Windows
        ReleaseCapture()
        SendMessage(ptr_Handle, WM_SYSCOMMAND, &HF012, 0)
    End Sub
#End Region
    ''' <summary>
    ''' Returns Nothing when the file is missing or when opening or deserializing fails for any
    ''' reason, so callers must check for Nothing instead of catching exceptions.
    ''' </summary>
    Public Function LoadPrintListFromFile(sFile As String) As PrintList
        If Not My.Computer.FileSystem.FileExists(sFile) Then Return Nothing
        Dim xmlSer As XmlSerializer = Nothing
        Dim mFs As FileStream = Nothing
        Dim reader As XmlTextReader = Nothing
        Try
            xmlSer = New XmlSerializer(GetType(PrintList))
            mFs = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            reader = New XmlTextReader(mFs)
            ' With no resolver, the reader does not fetch external DTDs or entities that the file
            ' refers to.
            reader.XmlResolver = Nothing
            Dim mtr As PrintList = xmlSer.Deserialize(reader)
            mtr.saveFile = sFile
            Return mtr
        Catch ex As Exception
            Return Nothing
        Finally
            ' The stream and reader are closed on every path, including after the early Return
            ' inside Try.
            If mFs IsNot Nothing Then
                mFs.Close()
                mFs.Dispose()
            End If
            If xmlSer IsNot Nothing Then xmlSer = Nothing
            If reader IsNot Nothing Then reader.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads one "name=value,name=value" entry from the settings file and adds it as a single new
    ''' row. Every name must be a column of dTab, since the row indexer throws for unknown columns;
    ''' columns that are not named keep their default values.
    ''' </summary>
    Public Sub SetRowValueFromString(sFile As String, sSection As String, sKey As String, ByRef dTab As DataTable)
        '获取某个节点的值，增加到指定的行中
        Dim s As String = ""
        Dim st As String() = Nothing
        Dim dRow As DataRow = Nothing
        Dim sField As String = ""
        Dim sValue As String = ""
        s = MicrocodeStrIoClass.GetS.RIni(sFile, sSection, sKey, "")
        ' A missing or blank entry leaves the table untouched.
        If s.Trim() = "" Then Exit Sub
        st = s.Split(New Char() {","})
        dRow = dTab.NewRow
        For Each s1 As String In st
            If s1.Trim <> "" Then
                GetPv(s1, sField, sValue)
                sValue = ReplaceParaFan(sValue)
                dRow(sField) = sValue
            End If
        Next
        dTab.Rows.Add(dRow)
        ' Accepting changes at once marks the new row Unchanged, so it does not appear as an added
        ' row in GetChanges.
        dTab.AcceptChanges()
    End Sub
    '<summary>
    '功能：表达式替换
    '<param name='srcstr'>源字符串</param>
    '<param name='patrn'>表达式字符串</param>
    '<param name='replStr'>替换字符串</param>
    '<returns>string,替换后的结果</returns>
    '次函数可用特定符号把表达式表示出来，执用此函数可实现对一类字符串的替换,例如：表达式{(.*?)=(.*?)}可理解为：“{字符串=字符串}”，
    '其中第一个子表达式：（.*）替换了“=”左边的字符串，而第二个子表达式:(.*)替换了“=”的右边的字符串可通过正则里面的$进行读取替换过的字符串，从而实现
    '对这类的格式化字符串进行相互转化。
    '</summary>
    Public Function ReplaceExp(ByVal srcstr, ByVal patrn, ByVal replStr) As String
        Dim regex As New Text.RegularExpressions.Regex("", RegexOptions.IgnoreCase)
        Dim result As String
        ' Replaces every match of patrn in srcstr, ignoring case. For example, srcstr "a=b", patrn
        ' "(\w+)=(\w+)" and replStr "$2:$1" give "b:a".
        result = regex.Replace(srcstr, patrn, replStr, _
                RegexOptions.IgnoreCase)
        regex = Nothing
        Return result
    End Function
    Public Function CheckStrIn(sStr As String, sChe As String) As Boolean
        Dim regex As New Text.RegularExpressions.Regex("", RegexOptions.IgnoreCase)
        Dim bIs As Boolean = False
        ' sChe is a regular expression, so characters such as "." or "(" must be escaped to match
        ' literally. The result is True if it matches anywhere in sStr, ignoring case.
        bIs = System.Text.RegularExpressions.Regex.IsMatch(sStr, sChe, RegexOptions.IgnoreCase)
        regex = Nothing
        Return bIs
    End Function
    ''' <summary>
    ''' Each pair's name selects a property that must hold an InfoBase, and the text goes into its
    ''' value; names with no matching public property are skipped.
    ''' </summary>
    Public Sub SetValueFromString(sString As String, obj As Object)
        Dim st() As String = sString.Split(New Char() {","})
        Dim sP As String = ""
        Dim sV As String = ""
        For Each s As String In st
            If s.Trim <> "" Then
                GetPv(s, sP, sV)
                sV = ReplaceParaFan(sV)
                SetItemValue(obj, sP, sV)

            End If

        Next
    End Sub
    ''' <summary>
    ''' Sets public instance fields by name, converting the text to each field's type. A value that
    ''' cannot be converted throws out of this loop, and fields set earlier keep their new values.
    ''' </summary>
    Public Sub SetFieldValueFromString(sString As String, obj As Object)
        Dim st() As String = sString.Split(New Char() {","})
        Dim sP As String = ""
        Dim sV As String = ""
        For Each s As String In st
            If s.Trim <> "" Then
                GetPv(s, sP, sV)
                sV = ReplaceParaFan(sV)
                SetFItemValue(obj, sP, sV)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Works like the field version but on properties, and also handles enums. A failed conversion
    ''' is logged and shown, and the loop goes on with the next pair.
    ''' </summary>
    Public Sub SetPropertyValueFromString(sString As String, obj As Object)
        Dim st() As String = sString.Split(New Char() {","})
        Dim sP As String = ""
        Dim sV As String = ""
        For Each s As String In st
            If s.Trim <> "" Then
                GetPv(s, sP, sV)
                sV = ReplaceParaFan(sV)
                SetPItemValue(obj, sP, sV)

            End If

        Next
    End Sub
    ''' <summary>
    ''' Splits at the first separator, so "Price = 12|5" gives iP 6, sP "Price" and sV "12|5" after
    ''' trimming. Later separators stay in the value, so "a=b=c" gives "a" and "b=c"; text without
    ''' the separator yields two empty strings.
    ''' </summary>
    Public Sub GetPv(sString As String, ByRef sP As String, ByRef sV As String, Optional sSplit As String = "=")

        Dim iP As Integer = 0
        Try
            iP = sString.IndexOf(sSplit)
            If iP <= -1 Then
                sV = ""
                sP = ""
                Exit Sub
            End If
            sP = Mid(sString, 1, iP).Trim
            ' Mid is 1-based, so iP + 2 is the first character after a one-character separator.
            sV = Mid(sString, iP + 2, sString.Length - iP).Trim
            If sV Is Nothing Then
                sV = ""
            End If
        Catch ex As Exception
            XsSetInfo.WriteError(ex, "")
            XsSetInfo.WriteError(ex, "")
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Names match public instance fields without regard to case. CDec and CDate follow the current
    ''' culture, so a text such as "12.5" converts differently where the comma is the decimal mark.
    ''' </summary>
    Private Sub SetFItemValue(obj As Object, sName As String, sValue As Object)
        Dim field As FieldInfo = obj.[GetType]().GetField(sName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.[Public])
        If field Is Nothing Then
            Exit Sub
        End If
        If field.FieldType Is GetType(Decimal) Then
            field.SetValue(obj, CDec(sValue))
        ElseIf field.FieldType Is GetType(String) Then
            field.SetValue(obj, CStr(sValue.ToString()))
        ElseIf field.FieldType Is GetType(DateTime) Then
            field.SetValue(obj, CDate(sValue))
        ElseIf field.FieldType Is GetType(Boolean) Then
            field.SetValue(obj, CBool(sValue))
        ElseIf field.FieldType Is GetType(Int32) Then
            field.SetValue(obj, CInt(sValue))
        ElseIf field.FieldType Is GetType(Int16) Then
            field.SetValue(obj, CShort(sValue))
        ElseIf field.FieldType Is GetType(Int32) Then
            field.SetValue(obj, CInt(sValue))
        Else
            ' Field types not listed above receive the text itself, which only works if the field
            ' can hold a String.
            field.SetValue(obj, sValue.ToString())
        End If
    End Sub
    Private Sub SetPItemValue(obj As Object, sName As String, sValue As Object)

        Try
            Dim field As PropertyInfo = obj.[GetType]().GetProperty(sName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.[Public])
            If field Is Nothing Then
                Exit Sub
            End If
            If field.PropertyType Is GetType(Decimal) Then
                field.SetValue(obj, CDec(sValue), Nothing)
            ElseIf field.PropertyType Is GetType(String) Then
                field.SetValue(obj, CStr(sValue.ToString()), Nothing)
            ElseIf field.PropertyType Is GetType(DateTime) Then
                field.SetValue(obj, CDate(sValue), Nothing)
            ElseIf field.PropertyType Is GetType(Boolean) Then
                field.SetValue(obj, CBool(sValue), Nothing)
            ElseIf field.PropertyType Is GetType(Int32) Then
                field.SetValue(obj, CInt(sValue), Nothing)
            ElseIf field.PropertyType Is GetType(Int16) Then
                field.SetValue(obj, CShort(sValue), Nothing)
            ElseIf field.PropertyType Is GetType(Int32) Then
                field.SetValue(obj, CInt(sValue), Nothing)
            ElseIf field.PropertyType.IsEnum Then
                ' Enum.Parse ignores case and accepts a member name, a comma-separated list of
                ' names, or a number written as text.
                field.SetValue(obj, [Enum].Parse(field.PropertyType, sValue, True), Nothing)
            Else
                field.SetValue(obj, sValue.ToString(), Nothing)
            End If
        Catch ex As Exception
            XsSetInfo.WriteError(ex, "")
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The property must hold a non-null InfoBase. Any other type makes DirectCast throw, and a
    ''' property holding Nothing throws on the assignment.
    ''' </summary>
    Public Sub SetItemValue(obj As Object, sName As String, sValue As Object)
        Dim info As PropertyInfo = obj.[GetType]().GetProperty(sName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.[Public])
        If info Is Nothing Then
            Exit Sub
        End If
        Dim inf As InfoBase = DirectCast(info.GetValue(obj, Nothing), InfoBase)
        inf.value = sValue
    End Sub
    ''' <summary>
    ''' "*" or an empty list saves every InfoBase property; otherwise only the listed names are
    ''' saved.
    ''' </summary>
    Public Function GetSaveString(obj As Object, sList As String) As String
        Dim s As String = ""
        If sList = "*" Or sList = "" Then
            s = GetSaveItemString(obj)
        Else
            s = GetListSaveItemString(obj, sList)
        End If
        ' Removing line feeds, carriage returns and tabs keeps the result on one line for the
        ' settings file.
        s = Replace(s, vbLf, "")
        s = Replace(s, vbCr, "")
        s = Replace(s, vbTab, "")
        Return s
    End Function
    ''' <summary>
    ''' oLw holds the Type objects to leave out; every other public property is written. A property
    ''' whose value is Nothing throws on ToString. Example: Name "A,B" and Qty 3 give
    ''' "Name=A|B,Qty=3".
    ''' </summary>
    Public Function GetObjPropertyString(obj As Object, oLw As Object()) As String
        Dim pers As PropertyInfo() = obj.[GetType]().GetProperties()
        Dim s As String = ""
        Dim t As String = ""
        For Each t1 As PropertyInfo In pers
            If CheckObjectHave(t1.PropertyType, oLw) = False Then
                t = ReplacePara(t1.GetValue(obj, Nothing).ToString())
                s &= t1.Name & "=" & t & ","
            End If
        Next

        ' Drops the comma after the last pair; with no pairs the empty string is returned.
        If s.Length > 0 Then
            s = s.Remove(s.Length - 1, 1)
        End If
        Return s
    End Function
    Public Function GetObjFiledsString(obj As Object, oLw As Object()) As String
        Dim pers As FieldInfo() = obj.[GetType]().GetFields()
        Dim s As String = ""
        Dim t As String = ""
        For Each t1 As FieldInfo In pers
            ' Attributes must equal Public exactly, so static, ReadOnly and constant fields are
            ' left out even though GetFields returns them.
            If t1.Attributes = FieldAttributes.Public And CheckObjectHave(t1.FieldType, oLw) = False Then
                t = ReplacePara(t1.GetValue(obj).ToString())
                s &= t1.Name & "=" & t & ","

            End If

        Next

        If s.Length > 0 Then
            s = s.Remove(s.Length - 1, 1)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Compares by reference, which works for Type objects because each type has a single Type
    ''' instance. A list that is Nothing excludes nothing.
    ''' </summary>
    Private Function CheckObjectHave(oType As Type, oLw As Object()) As Boolean
        If oLw Is Nothing Then
            Return False
        End If
        For Each oArray As Object In oLw
            If oArray Is oType Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Only values whose runtime type is exactly InfoBase are written, so derived types are
    ''' skipped. The key is the InfoBase name, not the property name, and a property holding Nothing
    ''' throws on GetType.
    ''' </summary>
    Private Function GetSaveItemString(obj As Object) As String
        Dim pers As PropertyInfo() = obj.[GetType]().GetProperties()
        Dim inf As InfoBase
        Dim s As String = ""
        Dim t As String = ""
        Dim tInfo As Object
        For Each t1 As PropertyInfo In pers
            tInfo = t1.GetValue(obj, Nothing)
            If tInfo.[GetType]() Is GetType(InfoBase) Then
                inf = DirectCast(tInfo, InfoBase)
                t = ReplacePara(inf.value.ToString())
                s &= inf.name & "=" & t & ","
            End If
        Next

        If s.Length > 0 Then
            s = s.Remove(s.Length - 1, 1)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Each listed name is trimmed for the written key. Names that find no property make
    ''' GetItemValue return Nothing and are left out.
    ''' </summary>
    Private Function GetListSaveItemString(obj As Object, sList As String) As String
        Dim st() As String = sList.Split(New Char() {","})
        Dim s As String = ""
        Dim sV As String = ""

        For Each s1 As String In st
            If Not s1 Is Nothing Then
                If s1.Trim <> "" Then
                    sV = GetItemValue(obj, s1.Trim)
                    If Not sV Is Nothing Then
                        sV = ReplacePara(sV)
                        s &= s1.Trim & "=" & sV & ","
                    End If
                End If
            End If
        Next
        If s.Length > 0 Then
            s = s.Remove(s.Length - 1, 1)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Looks up the property without regard to case and returns the value inside its InfoBase, or
    ''' Nothing when no such property exists.
    ''' </summary>
    Private Function GetItemValue(obj As Object, sName As String) As Object
        Dim info As PropertyInfo = obj.[GetType]().GetProperty(sName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.[Public])
        If info Is Nothing Then
            Return Nothing
        End If
        Dim inf As InfoBase = DirectCast(info.GetValue(obj, Nothing), InfoBase)
        Return inf.value
    End Function
    ''' <summary>
    ''' Commas become "|" so a value cannot split the pair list. Single quotes are dropped entirely
    ''' and do not come back on load.
    ''' </summary>
    Private Function ReplacePara(sString As String) As String
        If sString = "" Then Return ""
        Dim s As String = sString
        s = Replace(s, ",", "|")
        s = Replace(s, "'", "")
        If s Is Nothing Then
            s = ""
        End If
        Return s
    End Function
    ''' <summary>
    ''' Reverses only the comma step of ReplacePara, so a "|" that was already in the original value
    ''' also comes back as a comma.
    ''' </summary>
    Private Function ReplaceParaFan(sString As String) As String
        If sString = "" Then Return ""
        Dim s As String = sString
        s = Replace(s, "|", ",")
        If s Is Nothing Then
            s = ""
        End If
        Return s
    End Function
End Module
