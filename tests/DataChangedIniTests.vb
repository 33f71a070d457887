Imports MicrocodeShared.MicrocodeStrIoClass
Imports Xunit

''' <summary>The DataChanged.Ini counters, kept by WriteCount under Para.WcfSetupPath.</summary>
Public Class DataChangedIniTests

    <Fact>
    Public Sub WriteCount_AddsToTheStoredCount_ZeroWritesNothing()
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' sDir is never created, so the file can only appear if WriteCount writes it.
        Dim sFile As String = sDir & "\DataChanged.Ini"
        Dim oXs As New XsSetInfo("0001")
        oXs.XsUse = New XsUseInfo With {.Para = New ParaInfoClass.ParaInfo With {.WcfSetupPath = sDir}}
        ' A count of 0 leaves no file behind at all.
        oXs.WriteCount(0)
        Assert.False(IO.File.Exists(sFile))
        oXs.WriteCount(5)
        oXs.WriteCount(2)
        ' The counts add up: 5 + 2 gives 7. Writing a count also sets canSend to True under
        ' [Send].
        Assert.Equal("7", GetS.RIni(sFile, "Count", "Xs", ""))
        Assert.Equal("True", GetS.RIni(sFile, "Send", "canSend", ""))
    End Sub
End Class
