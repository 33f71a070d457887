Imports MicrocodeShared.MicrocodeStrIoClass

Namespace smartOneLight

    Public NotInheritable Class StringHelper

        ''' <summary>The nIndex-th part (from 1) of sString split by sSplit; sDefault when that part
        ''' is missing or empty ("9600,8,N,1", 1 gives "9600").</summary>
        Public Shared Function Getstring(ByVal sString As String, ByVal nIndex As Integer, ByVal sSplit As String, ByVal sDefault As String) As String
            Dim s As String = GetS.Getstring(GetS.CVT(sString), nIndex, sSplit).Trim()
            Return If(s = "", sDefault, s)
        End Function

        ''' <summary>Whether sValue is one of the entries of sList split by sSplit (entries trimmed,
        ''' compared without regard to case); an empty sValue is in no list.</summary>
        Public Shared Function InList(ByVal sList As String, ByVal sValue As String, ByVal sSplit As String) As Boolean
            Dim sCheck As String = GetS.CVT(sValue).Trim()
            If sCheck = "" Then Return False
            For Each sItem As String In Split(GetS.CVT(sList), sSplit)
                If String.Equals(sItem.Trim(), sCheck, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Whether the category code sFlno lies in one of the categories listed in sGroups
        ''' (comma list): category codes nest by prefix, so "01" holds "0102" and "010203". "ALL" holds
        ''' every category.</summary>
        Public Shared Function check_in_Zsp(ByVal sGroups As String, ByVal sFlno As String) As Boolean
            Dim sCheck As String = GetS.CVT(sFlno).Trim()
            If sCheck = "" Then Return False
            For Each sItem As String In GetS.CVT(sGroups).Split(","c)
                sItem = sItem.Trim()
                If sItem = "" Then Continue For
                If String.Equals(sItem, "ALL", StringComparison.OrdinalIgnoreCase) Then Return True
                If sCheck.StartsWith(sItem, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        ''' <summary>nLen random digits; nSeed as in Tools.getRndString.</summary>
        Public Shared Function getRndNumber(ByVal nLen As Integer, ByVal nSeed As Integer) As String
            Return RndText("0123456789", nLen, nSeed)
        End Function
    End Class
End Namespace
