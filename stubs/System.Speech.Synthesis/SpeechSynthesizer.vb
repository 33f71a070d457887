' Stand-in for System.Speech.Synthesis.SpeechSynthesizer (Mono has no System.Speech): it writes each spoken text to a log file.
Imports System.IO
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace System.Speech.Synthesis

    ''' <summary>
    ''' Records what would be spoken, one line per text with the time, in the file named by
    ''' StandIn.Ini [Speech] LogFile beside the program (default Speech.Log there).
    ''' </summary>
    Public Class SpeechSynthesizer
        Implements IDisposable

        Private ReadOnly sLogFile As String

        Public Sub New()
            Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
            sLogFile = Path.Combine(sBase, GetS.RIni(Path.Combine(sBase, "StandIn.Ini"), "Speech", "LogFile", "Speech.Log"))
        End Sub

        Public Sub SpeakAsync(ByVal sText As String)
            SyncLock GetType(SpeechSynthesizer)
                File.AppendAllText(sLogFile, Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & " " & sText & Environment.NewLine)
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
