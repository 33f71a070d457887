''' <summary>
''' The access modes that DbFactory.SetMode takes. Each value picks one store of a DbFactory: 0 its
''' own database (the read modes), 1 the local store (XsNy), 2 the shared store (XsShared). The
''' callers write each sale row in the pairs XsNy/XsShared, Log/Acc, 日志方式/正常方式, Local_M/Cloud_M
''' and 1/2, first to the local store and then to the shared one.
''' </summary>
Public MustInherit Class IAccSqliteInterFace
    Public Enum E_SetMode
        _READ_ONLY_ZIP_SQLITE = 0
        EReadMode = 0
        driver_open_mode = 0
        XsNy = 1
        LocalMode = 1
        Local_M = 1
        Log = 1
        日志方式 = 1
        XsShared = 2
        Cloud_M = 2
        Acc = 2
        正常方式 = 2
    End Enum
End Class

Namespace seaAccessClass
    ''' <summary>The same E_SetMode, reached as seaAccessClass.IAccSqliteInterFace.E_SetMode.</summary>
    Public MustInherit Class IAccSqliteInterFace
        Inherits Global.IAccSqliteInterFace
    End Class
End Namespace
