Imports System.Xml.Serialization
Imports ParaInfoClass.ParaInfo
Imports seaPosTableInfo
Imports AliPayClass
Imports VipTableInfo

Imports YLPay.JF.mposplugin.e000
Imports YLPay.JF.javasdk.d000
Imports YLPay.JF.util
Imports Alipay_Class_V2

Imports MicrocodeShared.MicrocodeStrIoClass
Partial Public Class XsSetInfo

#Region "XsUse"
#End Region

#Region "支付相关"
#Region "工具"

#Region "充值小票相关 xsfk表"
    ''' <summary>
    ''' Fills the period, till, cashier, serial and time fields of a top-up receipt payment row from
    ''' XsUse. Each call writes a new onlyid GUID, so calling it twice on one row replaces the row's
    ''' id.
    ''' </summary>
    Private Sub SetXsFkInfo(ByRef oXsFkInfo As xsfkInfo)
        With oXsFkInfo
            ' Ny is stripped of dashes before slicing, so a value of form YYYY-MM-DD becomes
            ' YYYYMMDD; ym keeps the first six characters (year and month) and yy the first four
            ' (year).
            .ym.value = Mid(Replace(XsUse.Ny, "-", ""), 1, 6)
            .yy.value = Mid(Replace(XsUse.Ny, "-", ""), 1, 4)
            .ny.value = XsUse.Ny
            .jqh.Value = XsUse.Para.Skjno.Value
            .sky.Value = XsUse.NowKey.SkyId
            .lsh.value = XsUse.Lsh
            .sc.Value = XsUse.Para.Scno.Value
            ' The time is written as 24-hour HH:mm:ss from the local clock, not from Ny.
            .ctime.Value = Format(Date.Now, "HH:mm:ss")
            .SetDateTime()
            .onlyid.Value = System.Guid.NewGuid.ToString
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Total paid on the receipt, summed over fkje of every payment line; an empty XsFkItems gives
    ''' 0. For example, lines of 10.50 and 4.50 give 15.00.
    ''' </summary>
    Private Function GetFkje() As Decimal
        GetFkje = 0
        Dim oInfo As XsfkItemInfo
        For Each oInfo In XsFkItems
            GetFkje += oInfo.Xsfk.fkje.Value
        Next
    End Function

    ''' <summary>根据列表模式检查是否在允许范围之内</summary>
    ''' <param name="sShortString">短字符串代码，含有模式变量</param>
    ''' <param name="sCheck">要检查的字符串</param>
    ''' <returns>True允许，False不允许</returns>
    ''' <remarks>输入短字符串，编码成列表，ALL_[排除列表_]，全部允许支持
    ''' </remarks>
    Public Function CheckStrInList(ByVal sShortString As String, ByVal sCheck As String, Optional ByVal iBc As Integer = 4) As Boolean

        ' Only the exact strings ALL_ or ALL, in any case, allow everything without consulting the
        ' list; any other value, including ALL_ followed by more text, goes through the expansion
        ' below.
        If UCase(sShortString) = "ALL_" Then Return True
        If UCase(sShortString) = "ALL" Then Return True
        '要检查的列表
        Dim lsaShortList As List(Of String)
        ' The short code is expanded into a list by GlobalTools.CoverStringToLong, with iBc passed
        ' through unchanged (4 unless the caller says otherwise).
        lsaShortList = GlobalTools.CoverStringToLong(sShortString, iBc)

        Return CheckStrInList(lsaShortList, sCheck)
    End Function
    ''' <summary>
    ''' Membership test used by the account-slot lookups below. A Nothing list always answers False.
    ''' </summary>
    Public Function CheckStrInList(ByVal oList As List(Of String), ByVal sCheck As String) As Boolean
        If oList Is Nothing Then Return False
        '检查是否在列表中
        Dim lsa = From ba In oList Where ba = sCheck
        ' The match is an exact, case-sensitive string comparison; duplicates in the list only
        ' raise the count, and any count of one or more means allowed.
        Dim i As Integer = lsa.Count
        If i <= 0 Then Return False
        Return True
    End Function

    ''' <summary>建立享付QQ支付连接</summary>
    ''' <returns>返回享付QQ支付连接类</returns>
    ''' <remarks>只要方法内全部变量为字符串,</remarks>
    Private Function MakeQQPay_Partner_Key() As QQPayClass.QQ_Order_Pay
        ' Scans numbered QQPay account slots in the settings file and returns the first slot whose
        ' store list contains this store's Scno, or Nothing if none does.
        Dim sPartnerId As String = ""
        Dim sPartnerKey As String = ""
        Dim sMD As String = ""
        Dim sAppId As String = ""
        Dim sMid As String = ""
        Dim sSubMid As String = ""
        Dim sBz As String = ""

        ' Slots are read in order from 1; the first slot with a blank AppId ends the search, so
        ' slots after a gap are never reached.
        For i = 1 To 300
            sMD = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "QQPay_" & i.ToString & "_md", "")
            sPartnerId = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "QQPay_AppId_" & i.ToString(), "")
            sPartnerKey = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "QQPay_Key_" & i.ToString(), "")
            sMid = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "QQPay_MchId_" & i.ToString, "")
            sSubMid = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "QQPay_SubMchId_" & i.ToString, "")
            sBz = RIni(XsUse.Para.WcfParaSetupFile, "QQPay", "订单号区分标记", "")
            ' Only the AppId decides whether a slot exists; it is not copied into the returned
            ' order.
            If sPartnerId.Trim = "" Then Exit For
            ' With overlapping store lists, the lowest-numbered matching slot wins.
            If CheckStrInList(sMD, XsUse.Para.Scno.Value, 4) = True Then
                Const cModuleNameK = "Belsatra_WeiXinPay_P"
                Const cModulePasswordK = "Belsatra_WeiXinPay_K"
                Const cMch_id As String = "Belsatra_WeiXinPay_Mch_id"
                Const cSub_mch_id As String = "Belsatra_WeiXinPay_Sub_Mch_id"

                Dim oPayOrder As New QQPayClass.QQ_Order_Pay
                ' Each stored value is AES-decrypted with its own fixed password constant; the
                ' stored strings are ciphertext, not plain ids.
                oPayOrder.orderInfo.Key = EnDe.DeAes(sPartnerKey, cModulePasswordK)
                oPayOrder.orderInfo.bargainor_id = EnDe.DeAes(sMid, cMch_id)
                ' The decrypted merchant id is reused as partner and as op_user_id, and
                ' op_user_passwd receives the decrypted SubMchId value.
                oPayOrder.orderInfo.partner = oPayOrder.orderInfo.bargainor_id
                oPayOrder.orderInfo.op_user_id = oPayOrder.orderInfo.bargainor_id
                oPayOrder.orderInfo.op_user_passwd = EnDe.DeAes(sSubMid, cSub_mch_id)
                Return oPayOrder
            End If
        Next i
        Return Nothing
    End Function


    ''' <summary>建立享付微信支付连接</summary>
    ''' <returns>返回享付微信支付连接类</returns>
    ''' <remarks>只要方法内全部变量为字符串,</remarks>
    Private Function MakeWeiXinPay_Partner_Key() As WeiXinPayClass.WeiXin_Order_Pay
        ' Same slot scan as the QQPay lookup, but over the WeiXinPay section, returning a
        ' WeiXin_Order_Pay config for this store or Nothing.
        Dim sPartnerId As String = ""
        Dim sPartnerKey As String = ""
        Dim sMD As String = ""
        Dim sAppId As String = ""
        Dim sMid As String = ""
        Dim sSubMid As String = ""
        Dim sSuba As String = ""
        For i = 1 To 300
            sMD = RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "WeiXinPay_" & i.ToString & "_md", "")
            sPartnerId = RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "WeiXinPay_AppId_" & i.ToString(), "")
            sSuba = RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "WeiXinPay_sub_AppId_" & i.ToString(), "")
            sPartnerKey = RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "WeiXinPay_Key_" & i.ToString(), "")
            sMid = RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "WeiXinPay_MchId_" & i.ToString, "")
            sSubMid = RIni(XsUse.Para.WcfParaSetupFile, "WeiXinPay", "WeiXinPay_SubMchId_" & i.ToString, "")
            ' A blank AppId ends the scan; slots after the first gap are ignored.
            If sPartnerId.Trim = "" Then Exit For
            If CheckStrInList(sMD, XsUse.Para.Scno.Value, 4) = True Then
                Const cModuleNameP = "Belsatra_WeiXinPay_P"
                Const cModulePasswordK = "Belsatra_WeiXinPay_K"
                Const cMch_id As String = "Belsatra_WeiXinPay_Mch_id"
                Const cSub_mch_id As String = "Belsatra_WeiXinPay_Sub_Mch_id"

                Dim oPayOrder As New WeiXinPayClass.WeiXin_Order_Pay
                oPayOrder.config.appid = EnDe.DeAes(sPartnerId, cModuleNameP)
                ' The sub app id is optional: when blank it stays an empty string instead of being
                ' decrypted.
                If sSuba.Trim = "" Then
                    oPayOrder.config.sub_appId = ""
                Else
                    oPayOrder.config.sub_appId = EnDe.DeAes(sSuba, cModuleNameP)
                End If
                oPayOrder.config.key = EnDe.DeAes(sPartnerKey, cModulePasswordK)
                oPayOrder.config.mch_id = EnDe.DeAes(sMid, cMch_id)
                ' Store and till numbers come from XsUse, not from the settings slot.
                oPayOrder.config.Md = XsUse.Sc
                oPayOrder.config.Skj = XsUse.Skj
                ' The sub merchant id follows the same rule: blank in settings means empty, never
                ' a decrypt attempt.
                If sSubMid.Trim = "" Then
                    oPayOrder.config.sub_mch_id = ""
                Else
                    oPayOrder.config.sub_mch_id = EnDe.DeAes(sSubMid, cSub_mch_id)
                End If
                Return oPayOrder
            End If
        Next i
        Return Nothing
    End Function

    ''' <summary>建立万集卡支付连接</summary>
    ''' <returns>返回万集卡支付连接类</returns>
    ''' <remarks></remarks>
    Private Function Make_WanJiKA_Partner_Key() As WanJiKA_Class.WanJiKa_Pay
        ' Builds the WanJiKA payment config for this store from the first matching slot, or
        ' returns Nothing.
        Dim sPartnerId As String = ""
        Dim sPartnerKey As String = ""
        Dim sMD As String = ""
        Dim sAppId As String = ""
        Dim sMid As String = ""
        Dim sSubMid As String = ""
        Dim sWjMechId As String = ""
        Dim sWjStoreId As String = ""
        ' These two values are read once before the loop and are shared by whichever slot matches.
        sWjMechId = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WANJIKA", "订单号区分标记", "")
        ' The store's own merchant id is looked up under a key equal to the store number; when
        ' that key is absent the store number itself is used as the default.
        sWjStoreId = smartOneLight.Tools.RIni(XsUse.Para.WcfParaSetupFile, "WANJIKA", XsUse.Sc, XsUse.Sc)
        For i = 1 To 300
            sMD = RIni(XsUse.Para.WcfParaSetupFile, "WanJiKA", "WanJiKA_" & i.ToString & "_md", "")
            sPartnerId = RIni(XsUse.Para.WcfParaSetupFile, "WanJiKA", "WanJiKA_AppId_" & i.ToString(), "")
            sPartnerKey = RIni(XsUse.Para.WcfParaSetupFile, "WanJiKA", "WanJiKA_Key_" & i.ToString(), "")
            sMid = RIni(XsUse.Para.WcfParaSetupFile, "WanJiKA", "WanJiKA_MchId_" & i.ToString(), "")
            sSubMid = RIni(XsUse.Para.WcfParaSetupFile, "WanJiKA", "WanJiKA_SubMchId_" & i.ToString(), "")
            If sPartnerId.Trim = "" Then Exit For
            If CheckStrInList(sMD, XsUse.Para.Scno.Value, 4) = True Then
                Const cModuleNameP = "Belsatra_WeiXinPay_P"
                Const cModulePasswordK = "Belsatra_WeiXinPay_K"
                Const cMch_id As String = "Belsatra_WeiXinPay_Mch_id"
                Const cSub_mch_id As String = "Belsatra_WeiXinPay_Sub_Mch_id"

                Dim oPayOrder As New WanJiKA_Class.WanJiKa_Pay
                oPayOrder.Config.app_id = EnDe.DeAes(sPartnerId, cModuleNameP)
                oPayOrder.Config.app_key = EnDe.DeAes(sPartnerKey, cModulePasswordK)
                ' mch_id is taken as read from settings, not decrypted, unlike app_id and app_key.
                oPayOrder.Config.mch_id = sWjStoreId
                oPayOrder.Config.Sc = XsUse.Sc
                oPayOrder.Config.Skj = XsUse.Skj
                oPayOrder.Config.sky = XsUse.Sky
                oPayOrder.Config.Abz = sWjMechId
                ' The sub merchant id is optional; blank stays empty.
                If sSubMid.Trim = "" Then
                    oPayOrder.Config.sub_mch_id = ""
                Else
                    oPayOrder.Config.sub_mch_id = EnDe.DeAes(sSubMid, cSub_mch_id)
                End If
                Return oPayOrder
            End If
        Next i
        Return Nothing
    End Function


    ''' <summary>创建阿里合作伙伴连接 V2</summary>
    ''' <remarks>阿里合作伙伴各参数,partner,Key,sid,sem,a三个必要参数</remarks>
    Private Sub MakeAliPay_Partner_Key_V2()
        ' Fills the shared alipay_Config_V2 settings for this store instead of returning an
        ' object; callers read those fields afterwards.
        Dim sPartnerId As String = ""
        Dim sPartnerKey As String = ""
        Dim sMD As String = ""
        Dim sAppId As String = ""
        Dim sSID As String = ""

        ' The three fields are cleared first, so when no slot matches they stay empty and callers
        ' detect that by testing for blanks.
        alipay_Config_V2.privateKeyPem = ""
        alipay_Config_V2.app_Id = ""
        alipay_Config_V2.seller_id = ""

        For i = 1 To 300
            sMD = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_" & i.ToString & "_md", "")
            sPartnerId = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_partner_" & i.ToString(), "")
            sPartnerKey = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_Key_" & i.ToString(), "")
            sSID = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_SID_" & i.ToString(), "")
            ' A blank partner id ends the scan at the first gap in slot numbering.
            If sPartnerId.Trim = "" Then Exit For
            If CheckStrInList(sMD, XsUse.Para.Scno.Value, 4) = True Then
                'partner_id Key SID SEM A
                Const cPartnerM = "Belsatra_AliPay_P"
                Const cPartnerKM = "Belsatra_AliPay_K"
                Const cSidM = "Belsatra_AliPay_SID"
                Const cSemM = "Belsatra_AliPay_SEM"
                Const cAgentM = "Belsatra_AliPay_A"

                alipay_Config_V2.privateKeyPem = EnDe.DeAes(sPartnerKey, cPartnerKM)
                alipay_Config_V2.app_Id = EnDe.DeAes(sPartnerId, cPartnerM)
                alipay_Config_V2.seller_id = EnDe.DeAes(sSID, cSidM)
                ' Stops at the first slot whose store list contains Scno, so later matching slots
                ' never override it.
                Exit For
            End If
        Next i
    End Sub

    ''' <summary>创建阿里合作伙伴连接</summary>
    ''' <remarks>阿里合作伙伴各参数,partner,Key,sid,sem,a三个必要参数,已经加密
    ''' 调用此函数三个Config参数才有效
    ''' </remarks>
    Private Sub MakeAliPay_Partner_Key()
        ' Fills the shared AliPayClass Config for the version 1 flow; the config is shared state,
        ' so this must run before any call that uses it.
        Dim sPartnerId As String = ""
        Dim sPartnerKey As String = ""
        Dim sMD As String = ""
        Dim sAppId As String = ""
        Dim sSID As String = ""
        Dim sSemId As String = ""
        Dim sAgentId As String = ""

        ' Only Key and Partner are cleared here; Seller_Id, Seller_email and Agent_id are written
        ' only when a slot matches, which is why callers test just Key and Partner.
        AliPayClass.com.Alipay.Config.Key = ""
        AliPayClass.com.Alipay.Config.Partner = ""
        For i = 1 To 300
            sMD = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_" & i.ToString & "_md", "")
            sPartnerId = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_partner_" & i.ToString(), "")
            sPartnerKey = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_Key_" & i.ToString(), "")
            sSID = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_SID_" & i.ToString(), "")
            sSemId = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_SEM_" & i.ToString(), "")
            sAgentId = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "alipay_Agentid_" & i.ToString(), "")
            If sPartnerId.Trim = "" Then Exit For
            If CheckStrInList(sMD, XsUse.Para.Scno.Value, 4) = True Then
                'partner_id Key SID SEM A
                Const cPartnerM = "Belsatra_AliPay_P"
                Const cPartnerKM = "Belsatra_AliPay_K"
                Const cSidM = "Belsatra_AliPay_SID"
                Const cSemM = "Belsatra_AliPay_SEM"
                Const cAgentM = "Belsatra_AliPay_A"

                AliPayClass.com.Alipay.Config.Key = EnDe.DeAes(sPartnerKey, cPartnerKM)
                AliPayClass.com.Alipay.Config.Partner = EnDe.DeAes(sPartnerId, cPartnerM)
                AliPayClass.com.Alipay.Config.Seller_Id = EnDe.DeAes(sSID, cSidM)
                AliPayClass.com.Alipay.Config.Seller_email = EnDe.DeAes(sSemId, cSemM)
                ' The agent id is optional: an empty setting yields an empty Agent_id without
                ' decrypting.
                If sAgentId = "" Then
                    AliPayClass.com.Alipay.Config.Agent_id = ""
                Else
                    AliPayClass.com.Alipay.Config.Agent_id = EnDe.DeAes(sAgentId, cAgentM)
                End If
                Exit For
            End If
        Next i

    End Sub

#Region "常用检查"
    ''' <summary>检查是否需要退款</summary>
    ''' <returns>True需要退款,False不需要退款</returns>
    ''' <remarks></remarks>
    Private Function check3Pay() As Boolean
        ' Answers True as soon as any payment line uses Alipay, WXPAY or WANJIKA, compared
        ' case-insensitively; an empty receipt gives False.
        For Each oInfo In XsFkItems
            '验证是否有在线支付
            If UCase(oInfo.Xsfk.fkid.value) = UCase("Alipay") _
                Or UCase(oInfo.Xsfk.fkid.value) = UCase("WXPAY") _
                Or UCase(oInfo.Xsfk.fkid.value) = UCase("WANJIKA") Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>检查消费收付款类型是否支持银付转化程序</summary>
    ''' <param name="sid">收款方式DI</param>
    ''' <returns>True,允许处理，False不允许处理该Fkid</returns>
    ''' <remarks></remarks>
    Public Function check_Can_Pay(ByVal sid As String) As Boolean
        ' Only the VOU payment type is restricted: it is refused when any existing payment line's
        ' fkid starts with V: in any case. Every other id, and VOU on a receipt with no V: lines,
        ' is allowed.
        If UCase(sid) = "VOU" Then
            For Each oInfo In XsFkItems
                If Mid(UCase(oInfo.Xsfk.fkid.value), 1, 2) = "V:" Then
                    '不允许
                    Return False
                End If
            Next
        End If
        Return True
    End Function
#End Region
#End Region

#Region "微信支付"
    '微信支付只有消费的支付，销售订单取消也可以处理，但需要销售员刷顾客的卡
    ''' <summary>微信支付撤销,会进行微信交易撤销</summary>
    ''' <returns>ERR错误,OK:编号成功</returns>
    ''' <remarks></remarks>
    Private Function WeiXin_Canc_Gm() As String
        ' Reverses a WeiXin transaction. The config must be found and complete, the order is
        ' queried, its state checked, and only then is the reversal posted. Returns ERR on any
        ' failure, otherwise OK: plus the order number used.
        Dim oWeiXinPay As WeiXinPayClass.WeiXin_Order_Pay = Nothing
        Dim sReturn As String = ""
        oWeiXinPay = MakeWeiXinPay_Partner_Key()
        If oWeiXinPay Is Nothing Then
            ShowFormFix("微信支付", "您所在的门店没有开通【微信支付】功能！！", "", False)
            Return "ERR"
        End If
        ' A matching slot whose decrypted appid, mch_id or key is blank counts as a settings
        ' error, reported differently from a store with no slot at all.
        If oWeiXinPay.config.appid.Trim = "" Or oWeiXinPay.config.mch_id.Trim = "" Or oWeiXinPay.config.key.Trim = "" Then
            ShowFormFix("微信支付", "您所在的门店【微信支付】设置有错误,请联系公司!！", "", False)
            Return "ERR"
        End If
        Dim sCancId As String = "" '动态交易码;  微信支付只有消费取消需要获得动态码
        Dim oResult As WeiXinPayClass.WeiXin_ReturnCode_Pay = Nothing
        ' The order number is obtained through getDynamic_Id in refund-number mode using
        ' XsUse._CancKey; it is not checked for blank before the query.
        sCancId = WeiXinPayClass.WeiXinTools.getDynamic_Id(0, WeiXinPayClass.WeiXinTools.E_Get_Id_Mode.退款编号, XsUse._CancKey)

        oWeiXinPay.orderInfo.out_trade_no = sCancId
        oResult = oWeiXinPay.Get_WeiXinOrder_Info()
        ' No reply from the query is treated as a communication failure rather than a refused
        ' order.
        If oResult Is Nothing Then
            ShowFormFix("微信支付", "撤销失败!网络通讯出现问题,没有得到返回数据", "", False)
            Return "ERR"
        End If
        '判断是否能退款
        If oResult.result_code <> "SUCCESS" Or oResult.return_code <> "SUCCESS" Then
            ShowFormFix("微信支付", "撤销失败!" & "订单状态不允许撤销!" & vbCrLf & oResult.err_code & " " & oResult.err_code_des, "", False)
            Return "ERR"
        End If
        ' A successful query on an order already in REVOKED state is refused, so a second reversal
        ' of the same order is never posted.
        If oResult.result_code = "SUCCESS" And oResult.return_code = "SUCCESS" And oResult.trade_state = "REVOKED" Then
            ShowFormFix("微信支付", "订单已经撤销!不允许多次撤销!!", "", False)
            Return "ERR"
        End If
        '允许退款的状态
        '1.SUCCESS—支付成功
        '2.REFUND—转入退款
        '3.NOTPAY—未支付
        sReturn = oWeiXinPay.PostWeiXin_Reverse()

        ' The reply is compared case-insensitively, so ok and OK both count as success.
        If UCase(sReturn) <> "OK" Then
            ShowFormFix("微信支付", "撤销失败!请联系[财务部门]进行查询", "", False)
            Return "ERR"
        End If
        AliPayClass.Tools.showMessage("撤销成功!!", AliPayClass.frm_Message.Message_Icon.i0_NONE, "微信撤销")
        Return "OK:" & sCancId
    End Function

#End Region

#Region "支付宝支付"
    '支付宝退款包括两种,一种是,已经支付了,是需要退款的,即消费
    '另一种是,订单取消,但并没有支付的过程,
    ''' <summary>支付宝支付撤销,会进行支付宝交易的撤销,包括消费的退款</summary>
    ''' <returns>ERR错误,"OK:编号"成功</returns>
    ''' <remarks></remarks>
    Private Function AliPay_Canc_GM() As String


        ' When check_is_TIP answers True this returns an empty string, which callers must tell
        ' apart from ERR and from OK:.
        If check_is_TIP("alipay") Then Return ""


        '如果是V2暂时不会维护
        Dim sVer As String = RIni(XsUse.Para.WcfParaSetupFile, "alipay", "Ver", "1.0") '默认版本1.0
        ' The settings key Ver picks the flow: 3.0 and 2.0 have their own branches, and any other
        ' value, including the default 1.0, falls through to the version 1 flow at the end.
        If UCase(sVer) = "3.0" Then
            ' Version 3.0 loads its settings through MakeAliPay_Partner_Key_V3, and the same three
            ' alipay_Config_V2 fields are then checked for blanks.
            MakeAliPay_Partner_Key_V3()
            If alipay_Config_V2.app_Id.Trim = "" Or alipay_Config_V2.privateKeyPem.Trim = "" Or alipay_Config_V2.seller_id.Trim = "" Then
                ShowFormFix("支付宝V2", "您所在的门店没有开通【支付宝支付】功能！！", "", False)
                Return "ERR"
            End If
            Dim sCancV2Id As String = ""
            Dim oAliv2Pay As New AliPay_Order_V2
            Dim oAliV2Return As Alipay_Return_V2
            ' A blank order number from the prompt aborts with ERR before any remote call.
            sCancV2Id = AliPayClass.Tools.getDynamic_Id(0, AliPayClass.Tools.E_Get_Id_Mode.退款编号, XsUse._CancKey)
            If sCancV2Id.Trim = "" Then
                ShowFormFix("支付宝", "支付宝[订单编号]没有输入！！", "", False)
                Return "ERR"
            End If
            ' The order is looked up first; anything other than OK in Is_Can_Cancel returns an
            ' empty string rather than ERR, after showing the reason.
            oAliV2Return = oAliv2Pay.Seek_Order(sCancV2Id)
            Dim sIs_Can_Cancel As String = ""
            sIs_Can_Cancel = oAliV2Return.Seek_Return.Is_Can_Cancel
            If sIs_Can_Cancel <> "OK" Then
                Tools_V2.showMessage("不允许取消!" & vbCrLf & sIs_Can_Cancel, Alipay_Class_V2.frm_Message.Message_Icon.i7_WARNING, "撤销失败!!")
                Return ""
            End If

            ' Only after the lookup allows it is the cancel sent; isError on the cancel reply
            ' decides success, and its error_String is shown in both cases.
            oAliV2Return = oAliv2Pay.Canc_Order(sCancV2Id)
            If oAliV2Return.Canc_Return.isError Then
                Alipay_Class_V2.Tools_V2.showMessage(oAliV2Return.Canc_Return.error_String, Alipay_Class_V2.frm_Message.Message_Icon.i7_WARNING, "撤销失败!!")
                Return "ERR"
            End If
            Alipay_Class_V2.Tools_V2.showMessage(oAliV2Return.Canc_Return.error_String, Alipay_Class_V2.frm_Message.Message_Icon.i6_OK, "撤销成功!")
            Return "OK:" & sCancV2Id
        End If

        If UCase(sVer) = "2.0" Then
            ' Version 2.0 leaves the remote calls to the frm_Canc_Pay dialog; this code only
            ' supplies the order and reads its P_Return.
            MakeAliPay_Partner_Key_V2()
            If alipay_Config_V2.app_Id.Trim = "" Or alipay_Config_V2.privateKeyPem.Trim = "" Or alipay_Config_V2.seller_id.Trim = "" Then
                ShowFormFix("支付宝V2", "您所在的门店没有开通【支付宝支付】功能！！", "", False)
                Return "ERR"
            End If
            Dim sCancV2Id As String = ""
            sCancV2Id = AliPayClass.Tools.getDynamic_Id(0, AliPayClass.Tools.E_Get_Id_Mode.退款编号, XsUse._CancKey)
            If sCancV2Id.Trim = "" Then
                ShowFormFix("支付宝", "支付宝[订单编号]没有输入！！", "", False)
                Return "ERR"
            End If
            Dim oAliv2Pay As New AliPay_Order_V2
            Dim oAliV2Return As Alipay_Return_V2 = Nothing
            Dim oFrm_Canc_Pay As New Alipay_Class_V2.frm_Canc_Pay
            oFrm_Canc_Pay.oALI = oAliv2Pay
            ' The amount is passed as 0 and the TD and UD fields are empty, so the dialog works
            ' from the order number OD alone.
            oFrm_Canc_Pay.Je = 0
            oFrm_Canc_Pay.OD = sCancV2Id

            oFrm_Canc_Pay.TD = ""
            oFrm_Canc_Pay.UD = ""
            oFrm_Canc_Pay.ShowDialog()

            ' Anything but exactly OK from the dialog, including closing it without finishing,
            ' counts as failure.
            If oFrm_Canc_Pay.P_Return <> "OK" Then
                ShowFormFix("支付宝", "撤销失败!请联系[财务部门]进行查询" & vbCrLf & oFrm_Canc_Pay.P_Return, "", False)
                oFrm_Canc_Pay.Dispose()
                Return "ERR"
            End If
            oFrm_Canc_Pay.Dispose()
            Return "OK:" & sCancV2Id
        End If

        Dim oAlipayCanCReturn As AliPayClass.AliPayReturn = Nothing

        Dim sSuperTradeNo As String = ""
        ' Version 1 builds a reference from store number, order-number mark, till and cashier; for
        ' example, store 0101, mark A, till 02 and cashier 15 give 0101A-02-15.
        sSuperTradeNo = XsUse.Sc & XsUse.Para.alipay_no_bz.Value & "-" & XsUse.Jqh & "-" & XsUse.Sky
        Dim sTradeNo As String = "" '第三方订单号
        Dim sCancA As String = ""
        MakeAliPay_Partner_Key()
        ' Only Partner and Key are checked, matching the two fields MakeAliPay_Partner_Key clears.
        If AliPayClass.com.Alipay.Config.Partner.Trim = "" Or AliPayClass.com.Alipay.Config.Key.Trim = "" Then
            ShowFormFix("支付宝", "您所在的门店没有开通【支付宝支付】功能！！", "", False)
            Return "ERR"
        End If
        Dim sCancId As String = ""  '动态交易码;  最好使用销售订单号
        sCancId = AliPayClass.Tools.getDynamic_Id(0, AliPayClass.Tools.E_Get_Id_Mode.退款编号, XsUse._CancKey)
        If sCancId.Trim = "" Then
            ShowFormFix("支付宝", "支付宝[订单编号]没有输入！！", "", False)
            Return "ERR"
        End If
        ' The second argument is passed empty, and sTradeNo and sCancA are passed as empty
        ' strings.
        oAlipayCanCReturn = AliPayClass.Tools.CancelOrder(sCancId, "", sSuperTradeNo, sTradeNo, sCancA)
        Dim sMess As String = ""
        sMess = AliPayClass.Tools.getCancleString(oAlipayCanCReturn)
        ' getCancleString turns the cancel reply into text, and only the exact string OK counts as
        ' success; anything else is shown to the cashier.
        If sMess <> "OK" Then
            ShowFormFix("支付宝", "撤销失败!请联系[财务部门]进行查询" & vbCrLf & sMess, "", False)
            Return "ERR"
        End If
        AliPayClass.Tools.showMessage("撤销成功!!", AliPayClass.frm_Message.Message_Icon.i6_OK, "支付宝撤销")
        Return "OK:" & sCancId
    End Function

#End Region

#End Region
End Class
