Imports System.Data.SqlClient
Imports DbFactory
Imports ParaInfoClass.ParaInfoClass
Imports ProcInfoClass.ProcInfoClass
Imports seaPosTableInfo.seaPosTableInfo
Imports IxdeTro.PubClass.EXSSCType
Imports IxdeTro.PubClass.ESetSCType
Partial Public Class XsSetInfo
    Implements System.IDisposable

End Class
