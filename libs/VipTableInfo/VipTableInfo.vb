Imports System.Xml.Serialization
Imports seaPosTableInfo

Namespace VipTableInfo

    ''' <summary>
    ''' A column's name and value. The columns of every row class are seaPosTableInfo.InfoBase
    ''' objects, which derive from this one.
    ''' </summary>
    <Serializable(), XmlType("VipInfoBase")> Public Class InfoBase
        Public Property name As String = ""
        Public Property value As Object = ""

        ''' <summary>The value as text, for callers that write the column itself.</summary>
        Public Overrides Function ToString() As String
            Return System.Convert.ToString(value)
        End Function
    End Class

    ''' <summary>A member card.</summary>
    <Serializable()> Public Class cardInfo
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("card", "sycs")
        End Sub
        Public Property id As seaPosTableInfo.InfoBase
        Public Property mc As seaPosTableInfo.InfoBase
        Public Property sr As seaPosTableInfo.InfoBase
        Public Property kl As seaPosTableInfo.InfoBase
        Public Property sycs As seaPosTableInfo.InfoBase
    End Class

    ''' <summary>The member's business group.</summary>
    <Serializable()> Public Class Yw_GroupInfo
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("yw_group", "")
        End Sub
        Public Property id As seaPosTableInfo.InfoBase
        Public Property name As seaPosTableInfo.InfoBase
    End Class

    ''' <summary>One business rule (points, discount, stored value …) of the member's group.</summary>
    <Serializable()> Public Class Yw_ListsInfo
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("yw_lists", "je1,value1,valuefield")
        End Sub
        Public Property id As seaPosTableInfo.InfoBase
        Public Property type As seaPosTableInfo.InfoBase
        Public Property je1 As seaPosTableInfo.InfoBase
        Public Property value1 As seaPosTableInfo.InfoBase
        Public Property valuefield As seaPosTableInfo.InfoBase
        Public Property valuemain As seaPosTableInfo.InfoBase
        Public Property other1 As seaPosTableInfo.InfoBase

        ''' <summary>A copy with its own column objects.</summary>
        Public Function clone() As Yw_ListsInfo
            Dim o As New Yw_ListsInfo
            Dim aMe As List(Of seaPosTableInfo.InfoBase) = Items()
            Dim aNew As List(Of seaPosTableInfo.InfoBase) = o.Items()
            For i As Integer = 0 To aMe.Count - 1
                aNew(i).value = aMe(i).value
            Next
            Return o
        End Function
    End Class

    ''' <summary>
    ''' An exception of the member's group (VIP_LW_LISTS): the items it names (spno item codes,
    ''' flno categories, comma lists) may not take business entry id ("" = every entry).
    ''' </summary>
    <Serializable()> Public Class Vip_Lw_ListsInfo
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("vip_lw_lists", "")
        End Sub
        Public Property id As seaPosTableInfo.InfoBase
        Public Property spno As seaPosTableInfo.InfoBase
        Public Property flno As seaPosTableInfo.InfoBase
    End Class

    ''' <summary>
    ''' A restriction of the member's group (VIP_XZ_LISTS): business entry id ("" = every entry) is
    ''' kept to the items its rows name (spno, flno as in Vip_Lw_ListsInfo).
    ''' </summary>
    <Serializable()> Public Class Vip_Xz_ListsInfo
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("vip_xz_lists", "")
        End Sub
        Public Property id As seaPosTableInfo.InfoBase
        Public Property spno As seaPosTableInfo.InfoBase
        Public Property flno As seaPosTableInfo.InfoBase
    End Class

End Namespace
