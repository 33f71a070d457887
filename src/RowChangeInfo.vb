Imports ParaInfoClass
Imports DbFactory
Imports ProcInfoClass
Imports WebAddr
Imports System.Data.SqlClient
Imports GlobalCs
Imports seaPosTableInfo
Imports VipTableInfo
Imports Esc_Print
Imports System.Drawing.Printing


Imports GetWcfDataSet
Imports smartOneLight
Imports ICCard_APP
Imports IxdeTro.IxdeTroTools


''' <summary>
''' 行变更信息
''' </summary>
<Serializable()> _
Public Class LyClass
    ''' <summary>
    ''' 四季票卡编号
    ''' </summary>
    Public CardId As String = ""
    ''' <summary>
    ''' 优惠有效时间
    ''' </summary>
    Public YwListId As String = ""
    ''' <summary>
    ''' 优惠套餐编号
    ''' </summary>
    Public TcId As String = ""
    ''' <summary>
    ''' 物品编码
    ''' </summary>
    Public spno As String = ""
    ''' <summary>
    ''' 物品名称
    ''' </summary>
    Public mc As String = ""
    ''' <summary>
    '''  组合商品物品信息
    ''' </summary>
    Public isHaveSon As String = ""
    ''' <summary>
    ''' 优惠价
    ''' </summary>
    Public jg As Decimal = 0
    ''' <summary>
    ''' 初始值 默认的物品价格
    ''' </summary>
    Public defaultjg As Decimal = 0
    ''' <summary>
    ''' 此商的其他规格价格
    ''' </summary>
    Public JgList As String = ""

    ''' <summary>
    ''' sp从属子商品编号
    ''' </summary>
    Public TcSpId As String = ""

    ''' <summary>
    ''' Not serialized, so after deserialization this is Nothing until setVipItem runs again.
    ''' GetDefaultJe and setVipOther1 read through it without a Nothing check, so setVipItem must be
    ''' called before either of them.
    ''' </summary>
    <NonSerialized()> Dim _VipListItem As VipTableInfo.Yw_ListsInfo = Nothing

    ''' <summary>
    ''' 获取需要 的子商品列表的函数
    ''' </summary>
    ''' <remarks></remarks>
    <NonSerialized()> Public getChangeSPList As D_GetChangeSPList

    ''' <summary>
    ''' 计算金额的函数
    ''' </summary>
    ''' <remarks></remarks>
    <NonSerialized()> Public DgetTcJe As DD_GetTcJe

    ''' <summary>
    ''' 克隆本身
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function clone() As LyClass
        ' MemberwiseClone copies every field shallowly, including the non-serialized link and both
        ' delegates, so the next lines clear them. The copy keeps only the plain data fields. It
        ' must be rebound with setVipItem and new delegates before GetDefaultJe, MakeChangedSp or
        ' GetTcJe is used on it.
        Dim copy As LyClass = CType(Me.MemberwiseClone(), LyClass)
        copy._VipListItem = Nothing
        copy.getChangeSPList = Nothing
        copy.DgetTcJe = Nothing
        Return copy
    End Function

    ''' <summary>
    ''' 价格是否可以
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDefaultJe() As Decimal
        ' The value of je1 is converted with CDec, so a value that CDec cannot convert raises an
        ' exception here.
        Return CDec(_VipListItem.je1.value)
    End Function
    Public ReadOnly Property VipListItem() As VipTableInfo.Yw_ListsInfo
        Get
            Return _VipListItem
        End Get
    End Property
    Public Sub setVipOther1(ByVal sString As String)
        _VipListItem.other1.value = sString
    End Sub
    Public Sub setVipItem(ByVal oVipList As VipTableInfo.Yw_ListsInfo)
        _VipListItem = oVipList
    End Sub
    ''' <summary>
    ''' 保存到Ini
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="sIdkey"></param>
    ''' <remarks></remarks>
    Public Sub SaveToFile(ByVal sFile As String, ByVal sIdkey As String)
        ' All of this object's fields are turned into one string and written under section
        ' LYClass, with sIdkey as the key. LoadFromFile reads the same section and key back.
        Dim sData As String = GetObjFiledsString(Me, Nothing)
        MicrocodeShared.MicrocodeStrIoClass.GetS.WIni(sFile, "LYClass", sIdkey, sData)
    End Sub

    ''' <summary>
    ''' 从Ini载入信息
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="sIdKey"></param>
    ''' <remarks></remarks>
    Public Sub LoadFromFile(ByVal sFile As String, ByVal sIdKey As String)
        Dim s As String = MicrocodeShared.MicrocodeStrIoClass.GetS.RIni(sFile, "LYClass", sIdKey, "")
        ' A blank or missing entry sets spno to NOTHING as a marker. The string, blank or not, is
        ' still passed to SetFieldValueFromString afterwards.
        If s.Trim = "" Then
            spno = "NOTHING"
        End If
        SetFieldValueFromString(s, Me)

    End Sub

    ''' <summary>
    ''' 产生需要改变的商品
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeChangedSp() As DataRow()
        ' Returns Nothing instead of calling when no delegate is bound, which is always the case
        ' on a clone. Otherwise the bound function receives TcSpId.
        If getChangeSPList Is Nothing Then
            Return Nothing
        End If
        Return getChangeSPList(TcSpId)

    End Function

    ''' <summary>
    ''' 获取套餐需要的金额
    ''' </summary>
    ''' <param name="mYwListId"></param>
    ''' <param name="mTcId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTcJe(Optional ByVal mYwListId As String = "", Optional ByVal mTcId As String = "") As Decimal
        ' Blank or whitespace-only arguments fall back to this object's own fields. For example,
        ' GetTcJe("", "T9") asks for the stored YwListId with TcId T9. There is no Nothing check
        ' on DgetTcJe, so unlike MakeChangedSp it must be bound first.
        Dim nYwListId As String = mYwListId : Dim nTcId As String = mTcId
        If nYwListId.Trim = "" Then nYwListId = YwListId
        If nTcId.Trim = "" Then nTcId = TcId
        Return DgetTcJe(nYwListId, nTcId)
    End Function
    ''' <summary>
    ''' 获取可用的子物品
    ''' </summary>
    ''' <param name="sTcSpId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Delegate Function D_GetChangeSPList(ByVal sTcSpId As String) As DataRow()

    ''' <summary>
    ''' 计算套餐的金额
    ''' </summary>
    ''' <param name="sYwListId"></param>
    ''' <param name="Tcid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Delegate Function DD_GetTcJe(ByVal sYwListId As String, ByVal Tcid As String) As Decimal
End Class

''' <summary>
''' Serializable plain record of public fields with no behaviour. isHave starts False and both
''' prices start at 0.
''' </summary>
<Serializable()> _
Public Class TcChangedSp
    Public isHave As Boolean = False
    Public spno As String = ""
    Public mc As String = ""
    Public tm As String = ""
    Public lsj As Decimal = 0
    Public Jg As Decimal = 0
End Class
