Namespace ProcInfoClass

    ''' <summary>The procedure the till is in (XsSetInfo.NowProcItem/SonProcItem); the engine only
    ''' keeps it.</summary>
    Public Class ProcItem
    End Class
End Namespace
