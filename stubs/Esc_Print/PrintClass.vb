' Stand-in for the Esc_Print SDK (receipt printer, customer display, cash drawer, FRX templates): it writes what a device would print or show to a text file per device.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace Esc_Print

    ''' <summary>What a customer display or drawer call is for; also the part of a template it uses.</summary>
    Public Enum _RowAttach
        DjRow3
        Hj
        JZ
        OpenBox
        PrintTotal
    End Enum

    Public NotInheritable Class Tools
        ''' <summary>Set by the caller while a slip must print whatever happens (PrintString).</summary>
        Public Shared isForce_Print As Boolean
    End Class

    ''' <summary>A FastReport template for an aid printer: the caller fills dPrintData, which is printed as tables.</summary>
    Public Class FRX_Class
        Public dPrintData As DataSet
        Public FastPrintFile As String = ""
        Public PrinterName As String = ""

        Public Sub InitPrint()
            If dPrintData Is Nothing Then dPrintData = New DataSet
        End Sub
    End Class

    ''' <summary>
    ''' One device. Its output is appended to &lt;folder&gt;\&lt;device name&gt;.txt, the folder being named by
    ''' StandIn.Ini [Esc_Print] OutPath beside the program (default EscOut there).
    ''' The template (LoadPrintAidFile) is a plain text file in sections: [Print] is the receipt and the
    ''' aid ticket, [Hj], [JZ], [PrintTotal], [DjRow3] and [OpenBox] are what PrintData(_RowAttach) shows,
    ''' [Setup] OpenBoxPort= names a drawer port. Lines starting with ";" are comments. In a line,
    ''' {field|format|default} is filled through ReplFieldValue (e.g. {@XS.mc}, {@XS.xsje|0.00},
    ''' {@Xsje|0.00} for a sale total); a line holding only {FOR XS} … {NEXT} repeats for 0 to
    ''' GetForNum (nested loops pass the outer loop as parent); a line whose field gives {NO_SHOW} is left out.
    ''' </summary>
    Public Class PrintClass

        Public Enum E_device
            Printer
        End Enum

        Public Delegate Function DP_ReplFieldValue(nForNum As Integer, RowAttach As _RowAttach, sField As String, dIsFormat As Boolean, sFormat As String, sDefalutValue As String, ParentBz As String, ParentForNum As Integer, sSend As String) As String
        Public Delegate Function DP_GetForNum(RowAttach As _RowAttach, nForBz As String, ParentBz As String, ParentForNum As Integer) As Integer
        Public Delegate Function DP_CheckAidSendHave(sSend As String) As Boolean
        Public Delegate Function DP_CheckAidSendHave_ForOne(nIndex As Integer, sSend As String) As Boolean
        Public Delegate Function DP_MakeFRX_Data(oFrx As FRX_Class, sSend As String) As Boolean

        Public ReplFieldValue As DP_ReplFieldValue
        Public GetForNum As DP_GetForNum
        Public CheckAidSendHave As DP_CheckAidSendHave
        Public checkAidSendHave_ForOne As DP_CheckAidSendHave_ForOne
        Public MakeFRX_Data As DP_MakeFRX_Data
        Public oFRX As FRX_Class
        Public ReadOnly PrintData As PrintDataClass

        Friend sDevice As String = "Printer"
        Friend sTemplateFile As String = ""
        Friend oSections As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            PrintData = New PrintDataClass(Me)
        End Sub

        ''' <summary>Names the device and reads its template; the logo and image files are not printed here.</summary>
        Public Sub LoadPrintAidFile(ByVal nDevice As E_device, ByVal sPrinterName As String, ByVal sTemplate As String, ByVal sLogoFile As String, ByVal sImageFile As String, ByVal oPara As Object)
            If GetS.CVT(sPrinterName).Trim <> "" Then sDevice = sPrinterName.Trim
            sTemplateFile = If(GetS.CVT(sTemplate) = "", "", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sTemplate))
            InitPrint()
        End Sub

        ''' <summary>Starts a print job: reads the template again, so a changed file takes effect.</summary>
        Public Sub InitPrint()
            oSections.Clear()
            If sTemplateFile = "" OrElse Not File.Exists(sTemplateFile) Then Return
            Dim oLines As List(Of String) = Nothing
            For Each sLine As String In File.ReadAllLines(sTemplateFile, Encoding.UTF8)
                If sLine.TrimStart.StartsWith(";") Then Continue For
                Dim m As Match = Regex.Match(sLine.Trim, "^\[([^\]]+)\]$")
                If m.Success Then
                    oLines = New List(Of String)
                    oSections(m.Groups(1).Value.Trim) = oLines
                ElseIf oLines IsNot Nothing Then
                    oLines.Add(sLine)
                End If
            Next
        End Sub

        Friend Sub Output(ByVal sDeviceName As String, ByVal sText As String)
            If sText = "" Then Return
            Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
            Dim sDir As String = Path.Combine(sBase, GetS.RIni(Path.Combine(sBase, "StandIn.Ini"), "Esc_Print", "OutPath", "EscOut"))
            Directory.CreateDirectory(sDir)
            SyncLock GetType(PrintClass)
                File.AppendAllText(Path.Combine(sDir, sDeviceName & ".txt"), sText.TrimEnd(ControlChars.Cr, ControlChars.Lf) & Environment.NewLine & "----" & Environment.NewLine, Encoding.UTF8)
            End SyncLock
        End Sub

        ''' <summary>Fills a template section through the caller's delegates; "" when there is no such section.</summary>
        Friend Function Render(ByVal sSection As String, ByVal nRow As _RowAttach, ByVal sSend As String) As String
            If Not oSections.ContainsKey(sSection) Then Return ""
            Dim sb As New StringBuilder
            RenderBlock(oSections(sSection), 0, oSections(sSection).Count, nRow, sSend, 0, "", "", 0, sb)
            Return sb.ToString
        End Function

        Private Shared ReadOnly rxFor As New Regex("^\{FOR\s+(\w+)\}$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly rxField As New Regex("\{([^{}|]*)(?:\|([^{}|]*))?(?:\|([^{}]*))?\}")

        Private Sub RenderBlock(ByVal oLines As List(Of String), ByVal nFrom As Integer, ByVal nTo As Integer, ByVal nRow As _RowAttach, ByVal sSend As String,
                                ByVal nFor As Integer, ByVal sLoopBz As String, ByVal sParentBz As String, ByVal nParentFor As Integer, ByVal sb As StringBuilder)
            Dim i As Integer = nFrom
            While i < nTo
                Dim m As Match = rxFor.Match(oLines(i).Trim)
                If m.Success Then
                    Dim nEnd As Integer = i + 1, nDepth As Integer = 1
                    While nEnd < nTo
                        If rxFor.IsMatch(oLines(nEnd).Trim) Then nDepth += 1
                        If UCase(oLines(nEnd).Trim) = "{NEXT}" Then nDepth -= 1
                        If nDepth = 0 Then Exit While
                        nEnd += 1
                    End While
                    Dim sBz As String = m.Groups(1).Value
                    Dim nLast As Integer = If(GetForNum Is Nothing, -1, GetForNum(nRow, sBz, sLoopBz, nFor))
                    For n As Integer = 0 To nLast
                        If UCase(sBz) = "XS" AndAlso sSend <> "" AndAlso checkAidSendHave_ForOne IsNot Nothing AndAlso Not checkAidSendHave_ForOne(n, sSend) Then Continue For
                        RenderBlock(oLines, i + 1, nEnd, nRow, sSend, n, sBz, sLoopBz, nFor, sb)
                    Next
                    i = nEnd + 1
                    Continue While
                End If
                Dim dShow As Boolean = True
                Dim sLine As String = rxField.Replace(oLines(i),
                    Function(f As Match) As String
                        Dim sField As String = f.Groups(1).Value, sFormat As String = f.Groups(2).Value
                        Dim sDefault As String = If(f.Groups(3).Success, f.Groups(3).Value, If(sField.Contains("."), "", sField))
                        Dim s As String = If(ReplFieldValue Is Nothing, sDefault, ReplFieldValue(nFor, nRow, sField, sFormat <> "", sFormat, sDefault, sParentBz, nParentFor, sSend))
                        If s = "{NO_SHOW}" Then dShow = False
                        Return s
                    End Function)
                If dShow Then sb.AppendLine(sLine)
                i += 1
            End While
        End Sub

        ''' <summary>What the engine calls on EscPrint.PrintData / EscDisPlay.PrintData / EscOpenBox.PrintData.</summary>
        Public Class PrintDataClass
            Private ReadOnly oPrint As PrintClass
            Public sSendBmMc As String = ""
            Public sSendBmId As String = ""

            Friend Sub New(ByVal oParent As PrintClass)
                oPrint = oParent
            End Sub

            Public Sub printString(ByVal sText As String)
                oPrint.Output(oPrint.sDevice, sText)
            End Sub

            ''' <summary>The receipt: the template's [Print] part with every sale line.</summary>
            Public Sub PrintDataV2()
                oPrint.Output(oPrint.sDevice, oPrint.Render("Print", _RowAttach.JZ, ""))
            End Sub

            ''' <summary>A display or drawer call: the template's part named after nRow; the drawer kick is always written.</summary>
            Public Sub PrintData(ByVal nRow As _RowAttach)
                Dim sText As String = oPrint.Render(nRow.ToString, nRow, "")
                If nRow = _RowAttach.OpenBox Then sText = "<OpenBox>" & Environment.NewLine & sText
                oPrint.Output(oPrint.sDevice, sText)
            End Sub

            ''' <summary>
            ''' An aid (kitchen) ticket for department sBmId: nothing when CheckAidSendHave finds none of its
            ''' lines; an FRX template prints the tables MakeFRX_Data fills, a text one its [Print] part with
            ''' only the lines checkAidSendHave_ForOne lets through.
            ''' </summary>
            Public Sub PrintDataV2ImageAid_ESC(ByVal sBmId As String)
                If oPrint.CheckAidSendHave IsNot Nothing AndAlso Not oPrint.CheckAidSendHave(sBmId) Then Return
                Dim sb As New StringBuilder
                If sSendBmMc <> "" Then sb.AppendLine(sSendBmMc)
                If oPrint.oFRX IsNot Nothing Then
                    If oPrint.MakeFRX_Data IsNot Nothing Then oPrint.MakeFRX_Data(oPrint.oFRX, sBmId)
                    For Each oTab As DataTable In oPrint.oFRX.dPrintData.Tables
                        sb.AppendLine("[" & oTab.TableName & "]")
                        For Each oRow As DataRow In oTab.Rows
                            sb.AppendLine(String.Join(vbTab, oTab.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & GetS.CVT(oRow(c)))))
                        Next
                    Next
                    oPrint.Output(If(oPrint.oFRX.PrinterName = "", oPrint.sDevice, oPrint.oFRX.PrinterName), sb.ToString)
                Else
                    oPrint.Output(oPrint.sDevice, sb.ToString & oPrint.Render("Print", _RowAttach.JZ, sBmId))
                End If
            End Sub

            Public ReadOnly Property getOpenBoxPort As String
                Get
                    Dim oSetup As List(Of String) = Nothing
                    If Not oPrint.oSections.TryGetValue("Setup", oSetup) Then Return ""
                    For Each sLine As String In oSetup
                        If sLine.Contains("=") AndAlso UCase(sLine.Split("="c)(0).Trim) = "OPENBOXPORT" Then Return sLine.Substring(sLine.IndexOf("="c) + 1).Trim
                    Next
                    Return ""
                End Get
            End Property

            Public ReadOnly Property getPrintName As String
                Get
                    Return oPrint.sDevice
                End Get
            End Property

            ''' <summary>Kicks the drawer hanging on printer sName.</summary>
            Public Sub OpenBoxByPrintName(ByVal sName As String)
                oPrint.Output(sName, "<OpenBox>")
            End Sub
        End Class
    End Class

End Namespace
