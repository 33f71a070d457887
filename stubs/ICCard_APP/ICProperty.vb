' Stand-in for the IC card reader SDK's card object (ICCard_APP.ICProperty): the data of one card, read from the stand-in's card file.
Imports System.IO
Imports MicrocodeShared.MicrocodeStrIoClass

Namespace ICCard_APP

    ''' <summary>The card kinds a reader can be set to (setting ICCardType).</summary>
    Public Enum E_ICType
        M1
        SLE4442
    End Enum

    ''' <summary>
    ''' One card as the reader sees it. The reader stand-in keeps its cards in an INI file (StandIn.Ini
    ''' [ICCard] CardFile beside the program, default ICCards.Ini there), one section per card number:
    ''' type (an E_ICType name), syje (balance), jf (points), password, qyid (company id), mid and mc
    ''' (member number and name), gm (features: C stored value, H member, D discount), jfsale and jfds
    ''' (points: jfds points for each jfsale spent), hyj (Y: member prices), zk (discount tiers
    ''' "amount:rate,…" with the rate in 折, e.g. 100:9.5) and up (U: made by an upgrade, X: an old card
    ''' whose data moved to a new card).
    ''' </summary>
    <Serializable()> Public Class ICProperty

        Public Enum E_ReturnIsOK
            读卡失败
            OK
            升级过
        End Enum

        Public Enum E_IcNotUse
            Success
            非本公司卡
            卡类型不符
            密码错误
        End Enum

        <Serializable()> Public Class C_VipInfo
            Public vipId As String = ""
            Public vipMid As String = ""
            Public vipMc As String = ""
        End Class

        <Serializable()> Public Class C_VipGm
            Public vipIf_Cash As Boolean
            Public vipIf_Hy As Boolean
            Public vipIf_Dc As Boolean
        End Class

        <Serializable()> Public Class C_VipHy
            Public Hy_data_TotalJf As Decimal
            Public Hy_info_ifJf As Boolean
            Public Hy_Info_nJfSale As Decimal
            Public Hy_Info_nJfDs As Decimal
            Public Hy_Info_ifHyj As Boolean
        End Class

        <Serializable()> Public Class C_VipCash
            Public Cash_data_Syje As Decimal
        End Class

        ''' <summary>Up to three tiers: from IfD?D spent, the rate IfD?V (in 折) applies.</summary>
        <Serializable()> Public Class C_VipZk
            Public Zk_info_IfD1 As Boolean, ZK_Info_IfD1D As Decimal, ZK_Info_IfD1V As Decimal
            Public Zk_info_IfD2 As Boolean, ZK_Info_IfD2D As Decimal, ZK_Info_IfD2V As Decimal
            Public Zk_info_IfD3 As Boolean, ZK_Info_IfD3D As Decimal, ZK_Info_IfD3V As Decimal
        End Class

        Public vipInfo As New C_VipInfo
        Public VipGm As New C_VipGm
        Public VipHy As New C_VipHy
        Public VipCash As New C_VipCash
        Public VipZk As New C_VipZk

        ''' <summary>Amounts the dialogs write: top-up (Fill), deduction (Sub), checkout (XfJe paid, JfDs earned).</summary>
        Public Fillje As Decimal, Filljf As Decimal, Subje As Decimal, Subjf As Decimal
        Public XfJe As Decimal, JfBs As Integer, JfDs As Decimal, JfXfJe As Decimal, TotalXfje As Decimal, ZkJe As Decimal
        Public is_Fill_Ok As Boolean, is_Sub_OK As Boolean, is_XF_OK As Boolean

        Public _LastState As E_ReturnIsOK = E_ReturnIsOK.读卡失败
        Friend nIcState As E_IcNotUse = E_IcNotUse.Success

        ''' <summary>Whether the last read card may be used here (company, kind and password checked).</summary>
        Public ReadOnly Property getIcState As E_IcNotUse
            Get
                Return nIcState
            End Get
        End Property

        ''' <summary>The stored value that can pay.</summary>
        Public ReadOnly Property XFSyje As Decimal
            Get
                Return VipCash.Cash_data_Syje
            End Get
        End Property

        ''' <summary>
        ''' The discount as the share kept in percent for a sale of nJe: the highest tier reached,
        ''' so with tiers 100:9.5 and 300:9 a sale of 350 gives 90; below every tier it gives 0.
        ''' </summary>
        Public Function getZkL(ByVal nJe As Decimal) As Decimal
            Dim nRate As Decimal = 0, nFrom As Decimal = -1
            With VipZk
                If .Zk_info_IfD1 AndAlso nJe >= .ZK_Info_IfD1D AndAlso .ZK_Info_IfD1D > nFrom Then nFrom = .ZK_Info_IfD1D : nRate = .ZK_Info_IfD1V
                If .Zk_info_IfD2 AndAlso nJe >= .ZK_Info_IfD2D AndAlso .ZK_Info_IfD2D > nFrom Then nFrom = .ZK_Info_IfD2D : nRate = .ZK_Info_IfD2V
                If .Zk_info_IfD3 AndAlso nJe >= .ZK_Info_IfD3D AndAlso .ZK_Info_IfD3D > nFrom Then nFrom = .ZK_Info_IfD3D : nRate = .ZK_Info_IfD3V
            End With
            Return nRate * 10
        End Function

        ''' <summary>Fills this object from the card's record in the card file.</summary>
        Friend Sub LoadFrom(ByVal sId As String)
            vipInfo.vipId = sId
            vipInfo.vipMid = CardFile.Read(sId, "mid", sId)
            vipInfo.vipMc = CardFile.Read(sId, "mc", "")
            Dim sGm As String = UCase(CardFile.Read(sId, "gm", ""))
            VipGm.vipIf_Cash = sGm.Contains("C")
            VipGm.vipIf_Hy = sGm.Contains("H")
            VipGm.vipIf_Dc = sGm.Contains("D")
            VipCash.Cash_data_Syje = GetS.CNT(CardFile.Read(sId, "syje", "0"))
            VipHy.Hy_data_TotalJf = GetS.CNT(CardFile.Read(sId, "jf", "0"))
            VipHy.Hy_Info_nJfSale = GetS.CNT(CardFile.Read(sId, "jfsale", "0"))
            VipHy.Hy_Info_nJfDs = GetS.CNT(CardFile.Read(sId, "jfds", "0"))
            VipHy.Hy_info_ifJf = VipHy.Hy_Info_nJfSale > 0
            VipHy.Hy_Info_ifHyj = UCase(CardFile.Read(sId, "hyj", "N")) = "Y"
            Dim sTiers() As String = CardFile.Read(sId, "zk", "").Split(","c)
            With VipZk
                .Zk_info_IfD1 = ReadTier(sTiers, 0, .ZK_Info_IfD1D, .ZK_Info_IfD1V)
                .Zk_info_IfD2 = ReadTier(sTiers, 1, .ZK_Info_IfD2D, .ZK_Info_IfD2V)
                .Zk_info_IfD3 = ReadTier(sTiers, 2, .ZK_Info_IfD3D, .ZK_Info_IfD3V)
            End With
            _LastState = If(CardFile.Read(sId, "up", "") = "", E_ReturnIsOK.OK, E_ReturnIsOK.升级过)
        End Sub

        Private Shared Function ReadTier(ByVal sTiers() As String, ByVal n As Integer, ByRef nFrom As Decimal, ByRef nRate As Decimal) As Boolean
            If n >= sTiers.Length OrElse Not sTiers(n).Contains(":") Then Return False
            nFrom = GetS.CNT(sTiers(n).Split(":"c)(0))
            nRate = GetS.CNT(sTiers(n).Split(":"c)(1))
            Return True
        End Function
    End Class

    ''' <summary>The card file and the reader's settings (StandIn.Ini [ICCard] beside the program).</summary>
    Friend Module CardFile

        Function Setting(ByVal sKey As String, ByVal sDefault As String) As String
            Return GetS.RIni(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandIn.Ini"), "ICCard", sKey, sDefault)
        End Function

        Function FileName() As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Setting("CardFile", "ICCards.Ini"))
        End Function

        ''' <summary>The card lying on the reader (OnReader), or "" when the operator is to present one.</summary>
        Function OnReader() As String
            Return Setting("OnReader", "")
        End Function

        Function Exists(ByVal sId As String) As Boolean
            Return sId <> "" AndAlso Read(sId, "type", Nothing) IsNot Nothing
        End Function

        Function Read(ByVal sId As String, ByVal sKey As String, ByVal sDefault As String) As String
            Return GetS.RIni(FileName(), sId, sKey, sDefault)
        End Function

        Sub Write(ByVal sId As String, ByVal sKey As String, ByVal oValue As Object)
            GetS.WIni(FileName(), sId, sKey, oValue)
        End Sub

        ''' <summary>
        ''' Reads card sId into oIC and checks it against the reader's settings. Returns "" when the card
        ''' was read (oIC.getIcState then tells whether it may be used here), else why it could not be.
        ''' </summary>
        Function ReadCard(ByVal sId As String, ByVal oIC As ICProperty, ByVal nType As E_ICType, ByVal sPassword As String, ByVal sCompanyID As String) As String
            If Not Exists(sId) Then Return "没有检测到IC卡:" & sId
            oIC.LoadFrom(sId)
            If Read(sId, "up", "") = "X" Then Return "此卡已经升级为新卡,不能再使用"
            If Read(sId, "qyid", "") <> GetS.CVT(sCompanyID) Then
                oIC.nIcState = ICProperty.E_IcNotUse.非本公司卡
            ElseIf Read(sId, "type", "") <> nType.ToString Then
                oIC.nIcState = ICProperty.E_IcNotUse.卡类型不符
            ElseIf Read(sId, "password", "") <> GetS.CVT(sPassword) Then
                oIC.nIcState = ICProperty.E_IcNotUse.密码错误
            Else
                oIC.nIcState = ICProperty.E_IcNotUse.Success
            End If
            Return ""
        End Function
    End Module

End Namespace
