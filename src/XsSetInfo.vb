Imports smartOneLight.Tools
Imports System.Xml.Serialization
Imports ICCard_APP.ICCard_APP_Class
Imports System.Timers
Imports Esc_Print.PrintClass
Imports WanJiKA.WanJiKA_Class
Imports System.Runtime.InteropServices
Imports seaPosTableInfo.seaPosTableInfo
Imports smartOneLight.Web_Tools
Imports VipTableInfo.VipTableInfo
Imports System.Timers.Timer
Imports JsonClass
Imports WeiXinPayClass
Imports ParaInfoClass
Imports CMB_Pay
Imports China_UMS

''' <summary>
''' 销售主模块
''' 此模块的所有子模块将可以由什么界面完成？
''' 某些可以先放在界面上
''' </summary>
''' <remarks></remarks>
<Serializable()> Partial Public Class XsSetInfo
    Implements IDisposable
    ''' <summary>
    ''' Shared by every XsSetInfo instance. It stays Nothing until Init_Speech runs, and becomes
    ''' Nothing again after Kill_Reader.
    ''' </summary>
    Public Shared p_Reader As Speech.Synthesis.SpeechSynthesizer
    ''' <summary>
    ''' Disposes any synthesizer that already exists before making a new one, so calling this twice
    ''' never leaves an orphaned synthesizer holding audio resources.
    ''' </summary>
    Public Shared Sub Init_Speech()
        If p_Reader IsNot Nothing Then
            p_Reader.Dispose()
        End If
        p_Reader = New Speech.Synthesis.SpeechSynthesizer()
    End Sub
    ''' <summary>
    ''' Returns quietly when no synthesizer exists. SpeakAsync queues the text and returns at once,
    ''' so the till is not blocked while a receipt is read aloud; repeated calls are spoken one
    ''' after another.
    ''' </summary>
    Public Shared Sub Say(ByVal sText As String, Optional ByVal nSay_Repeat As Integer = 1)
        If p_Reader Is Nothing Then
            Exit Sub
        End If
        p_Reader.SpeakAsync(sText)
    End Sub
    ''' <summary>
    ''' Clearing the field after disposal makes later Say calls exit quietly instead of touching a
    ''' disposed object, until Init_Speech builds a new reader.
    ''' </summary>
    Public Shared Sub Kill_Reader()
        If p_Reader IsNot Nothing Then
            p_Reader.Dispose()
            p_Reader = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Work table for one points calculation. Get_Adv_Jf rebuilds it on every call, reads its rows
    ''' after the Start_JF loop, and disposes it before returning.
    ''' </summary>
    Private dTab_Jf As DataTable
    Public Event LshSeekForm As LshSeekFormEventHandler
    Public Event ShowSeekICVip As ShowSeekICVipEventHandler
    Public Xs_IC_Card As ICCard_APP.ICProperty
    Public cstTimeTab As DataTable
    Public spCxGroupTab As DataTable
    Public Event SetGlobalCxValue As SetGlobalCxValueEventHandler
#Region "--测试钟"
#End Region
    Public Event ShowMust As ShowMustEventHandler

#Region "数据库信息"
    ''' <summary>
    ''' 数据库对象,mdb文件在INI
    ''' </summary>
    ''' <remarks></remarks>
    Public Acc As DbFactory.DbFactory

    ''' <summary>
    ''' 存放销售数据文件Xs.mdb
    ''' </summary>
    ''' <remarks></remarks>
    Public AccXs As DbFactory.DbFactory
#End Region

    ''' <summary>
    ''' 当前结账方式(名称)
    ''' </summary>
    ''' <remarks></remarks>
    Public P_NowJzMode As String
    Public P_Jf_Mode As String

#Region "Private"
    Private _UseTable As DataTable
    Private _SaleCardItems As List(Of XsCardItemInfo)
    ''' <summary>
    ''' 记录已结账项目【用来撤消结账用的】,在登记卡券时会出现２种情况，即＋或-
    ''' </summary>
    ''' <remarks></remarks>
    Private _JzCardItems As List(Of XsCardItemInfo)
    Private _XsItems As List(Of XsItemInfo)
    Private _XsFkItems As List(Of XsfkItemInfo)
    Private _XjZkItems As List(Of XjZkItemInfo)
    Private _XsCardItems As List(Of XsCardItemInfo)
    ''' <summary>
    ''' 防止多人操作
    ''' </summary>
    ''' <remarks></remarks>
    Private _Critical As CxCritical.Criticals

    Private _GlobalSale As GlobalSaleS

    ''' <summary>
    ''' 销售菜品
    ''' </summary>
    ''' <remarks></remarks>
    Private _NowXs As XsItemInfo

    ''' <summary>
    ''' 销售付款
    ''' </summary>
    ''' <remarks></remarks>
    Private _NowXsFk As XsfkItemInfo
    ''' <summary>
    ''' 想当前的session对应GlobalProc表
    ''' </summary>
    ''' <remarks></remarks>
    Private _NowKey As ProcInfoClass.ProcItem
    ''' <summary>
    ''' 当前session在GlobalProc表内的内容
    ''' </summary>
    ''' <remarks></remarks>
    Private _SonKey As ProcInfoClass.ProcItem


#End Region
#Region "使用"
    ''' <summary>
    ''' 当前正在使用的信息，这个有些奇怪，现在找不到位置，先定义了
    ''' </summary>
    ''' <remarks></remarks>
    <XmlIgnore()> Public XsUse As XsUseInfo


#End Region

#Region "*****显示到销售界面用的临时表*****"
    ''' <summary>
    ''' 显示到销售界面用的临时表
    ''' </summary>
    ''' <remarks></remarks>
    <XmlIgnore()> Public OffSet As DataSet
#End Region
#Region "Event"
    Public Event E_DoReports As E_DoReportsEventHandler
    '清除自己
    Public Event _ClearMe As _ClearMeEventHandler
    Public Event XsItemAdded As XsItemAddedEventHandler
    Public Event XsFkItemAdded As XsFkItemAddedEventHandler
    Public Event EDeleteAllXsFk As EDeleteAllXsFkEventHandler

    Public Event XsItemDeleted As XsItemDeletedEventHandler

    ''' <summary>
    ''' 删除一个非常用的
    ''' </summary>
    ''' <remarks></remarks>
    Public Event XsOtherItemDeleted As XsOtherItemDeletedEventHandler
    Public Event XsFkItemDeleted As XsFkItemDeletedEventHandler

    Public Event XsToXsfk As XsToXsfkEventHandler
    Public Event XsFkToXs As XsFkToXsEventHandler
    Public Event EBeginChange As EBeginChangeEventHandler
    Public Event EEndChange As EEndChangeEventHandler
    Public Event FBeginChange As FBeginChangeEventHandler
    Public Event FEndChange As FEndChangeEventHandler
    Public Event EClearXj As EClearXjEventHandler
    ''' <summary>
    ''' 账号改变了
    ''' </summary>
    ''' <remarks></remarks>
    Public Event EFkFsChange As EFkFsChangeEventHandler
    Public Event EJzOk As EJzOkEventHandler
    Public Event XsModeChanged As XsModeChangedEventHandler
    ''' <summary>
    ''' 设置收银机右边的状态，操作方式【未选定，正在点击何量】
    ''' </summary>
    ''' <remarks></remarks>
    Public Event RightModeChanged As RightModeChangedEventHandler

#End Region

#Region "***修改现金折扣事件及***"
    ''' <summary>
    ''' 在UC_ItemGrid中要使用，但现在没用到
    ''' </summary>
    ''' <remarks></remarks>
    Public Event EShowXjZk As EShowXjZkEventHandler
    ''' <summary>
    ''' 隐藏现金折扣栏
    ''' </summary>
    ''' <remarks></remarks>
    Public Event EHideXjZk As EHideXjZkEventHandler
    ''' <summary>
    ''' 表示折扣已开始变动了
    ''' </summary>
    ''' <remarks></remarks>
    Public Event EXjZkBeginChange As EXjZkBeginChangeEventHandler
    Public Event EXjZkEndChange As EXjZkEndChangeEventHandler

    ''' <summary>
    ''' 只是准备删除，并没有删除
    ''' </summary>
    ''' <remarks></remarks>
    Public Event EXjZkBeginDeleteed As EXjZkBeginDeleteedEventHandler
    Public Event EXjZkEndDeleteed As EXjZkEndDeleteedEventHandler
#End Region

#Region "***修改价格，数量等事件***"
    Public Event EAllStateBeginChange As EAllStateBeginChangeEventHandler
    Public Event EAllStateEndChange As EAllStateEndChangeEventHandler
    Public Event EAllStateBeginDelete As EAllStateBeginDeleteEventHandler
    Public Event EAllStateEndDelete As EAllStateEndDeleteEventHandler
#End Region
#Region "加速销售中用的属性"
    Public Event ESpeed As ESpeedEventHandler
#End Region
#Region "--描述，当前选择的套餐已加入到已有的菜品列表中了【销售按钮组用的】"
    Public Event ECxAdded As ECxAddedEventHandler
    Public Event ECxShowEnd As ECxShowEndEventHandler
    Public Event ECxDeleted As ECxDeletedEventHandler
    Public Event ECxChanged As ECxChangedEventHandler
    Public Event ECxClear As ECxClearEventHandler
    Public Event ECxHaved As ECxHavedEventHandler
    Public Event ECxMakeCxslAfter As ECxMakeCxslAfterEventHandler
    Public Const nMaxKey As Integer = 1000

    ''' <summary>
    ''' keyName 为套餐的新名称，如 触发产生的新Key , ""代表选择原key . 如果package不为null,主Key 为DefKey ,回应的是Package,不产生新KEY
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ECxStart As ECxStartEventHandler

#End Region
    Public Event ELoadXsItemAll As ELoadXsItemAllEventHandler
#Region "--派生属性"
    Private _XsHj As Decimal, _OldXsHj As Decimal, _XsZkHj As Decimal, _SkJe As Decimal, _Xjzk As Decimal, _NoZkXs As Decimal

    ''' <summary>
    ''' 信息可以输入窗体之后，点右键后，进入保密模式，再点右键退出
    ''' </summary>
    ''' <remarks></remarks>
    Private _XsMode As UiMode
#End Region
    Private _mRightMode As _RightMode


    Public GetPassword As D_GetPassWord
    Public GetCardId As D_GetCardId

    Public XjOk As Boolean

    Public EscPrint As Esc_Print.PrintClass
    Public EscDisPlay As Esc_Print.PrintClass
    Public EscOpenBox As Esc_Print.PrintClass

    ''' <summary>
    ''' 击打印机声音
    ''' </summary>
    ''' <remarks></remarks>
    Private Dtimer As System.Timers.Timer
#Region " IDisposable Support "
#End Region
    ''' <summary>
    ''' 错误信息
    ''' </summary>
    ''' <remarks></remarks>
    Public Event JzError As JzErrorEventHandler
    Private _HaveVipJz As Boolean
    Private _isDelOk As Boolean = True

    Public getPlatBySpxx As D_getPlatformValueBySpxx
    Public Event ShowVipForm As ShowVipFormEventHandler
    ''' <summary>
    ''' 会员充值后的启动结账窗体
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ShowVipFormFix As ShowVipFormFixEventHandler
    Public D_ShowVipJfDh As DD_ShowVipJfDh
    Public Event ShowSeekVip As ShowSeekVipEventHandler
    Public notifyAccept_WTab As DataTable


    <XmlElement("Vou_Item", type:=GetType(VOU_Class))> Public Vou_Item As VOU_Class

    ''' <summary>
    ''' Declares the ANSI kernel32 INI reader. The caller must pass lpReturnedString already filled
    ''' to nSize characters, because the API writes into that buffer and the return value is the
    ''' number of characters copied.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' ANSI kernel32 INI writer. It writes lpString under the section and key in the given file,
    ''' and a nonzero return means success.
    ''' </summary>
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Only strings that pass check_is_Web_Address reach Run_Web_App. Any other string is dropped
    ''' silently, and sFace does not affect the outcome.
    ''' </summary>
    Public Sub Run_Public_Do(ByVal sFace As String, ByVal sDo_String As String)
        If smartOneLight.NetTools.check_is_Web_Address(sDo_String, True) Then
            Run_Web_App(sDo_String)
        End If
    End Sub

    ''' <summary>
    ''' Reads the command from the URL's "c" parameter. It posts the URL's own parameters, plus app
    ''' id, device id and signature fields, to the URL's root path, then adds each returned row to
    ''' the current sale through AddSp. If there is no "c" parameter, nothing is posted.
    ''' </summary>
    Public Sub Run_Web_App(ByVal sDo_Url As String)
        Dim sCommand As String = smartOneLight.NetTools.get_web_address_ParaValue(sDo_Url, "c")
        If sCommand = "" Then
            Exit Sub
        End If
        Dim sRootPath As String = smartOneLight.NetTools.get_web_address_RootPath(sDo_Url, True)
        Dim sPara As String = smartOneLight.NetTools.get_web_All_Para(sDo_Url, False)
        Dim oPost As New Seapos_WEB_Api_Class.Seapos_Post_Class()
        Dim oResult As smartOneLight.r_class = Nothing
        ' Make_Sign is given UserInfo, so both the app info and the user info must be loaded
        ' first. The timestamp, Commond and content fields appended below are read only after
        ' signing.
        oPost.AppInfo.Get_AppSecret_AppId(XsUse.Para.WcfParaSetupFile)
        oPost.UserInfo = New Seapos_WEB_Api_Class.User_Info()
        oPost.UserInfo.Set_Info_From_Ini(XsUse.Para.WcfSetupFile)
        oPost.Make_Sign(oPost.UserInfo)
        sPara = sPara & "&Appid=" & oPost.AppInfo.AppId & "&DeviceId=" & oPost.UserInfo.DevicesId
        sPara = sPara & "&TimeStamp=" & oPost.timestamp & "&Command=" & oPost.Commond & "&content=" & oPost.content
        ' The comparison ignores case through UCase. Only this command also sends the till's sale
        ' context (Sc, Jqh, Sky, Lsh, Ny) with the fixed caller values POS and SEAPOS.
        If UCase(sCommand) = "G_SCNB_O" Then
            sPara = sPara & "&WhoCall=POS&no1=" & XsUse.Sc & "&jqh=" & XsUse.Jqh & "&sky=" & XsUse.Sky & "&lsh=" & XsUse.Lsh & "&ny=" & XsUse.Ny & "&userId=SEAPOS"
        End If
        ' Every value needed from oPost has already been copied into sPara as text, so it can be
        ' released before the network call.
        oPost = Nothing
        oResult = Get_NB_POS_Data(sRootPath, sPara)
        ' Nothing means the post or the parse failed, and Get_NB_POS_Data has already logged the
        ' error and shown it.
        If oResult Is Nothing Then
            Exit Sub
        End If
        ' When r_code is anything but OK, the server's r_msg is shown in a form titled 辅助销售 and no
        ' goods are added.
        If oResult.r_code <> "OK" Then
            ShowFormFix("辅助销售", oResult.r_msg, "FIX", False)
        Else
            If oResult.tag_data Is Nothing Then
                Exit Sub
            End If
            Dim dTab As DataTable = Nothing
            Dim nCount As Integer
            Try
                ' tag_data must be JSON for a table with order_sl and spno columns. Each row loads
                ' its quantity and item code into XsUse and calls AddSp, just as if the code had
                ' been typed at the till.
                dTab = CType(JsonClass.JsonTools.Json_To_Object_super(CStr(oResult.tag_data), GetType(DataTable)), DataTable)
                nCount = 1
                For Each oRow As DataRow In dTab.Rows
                    ' Val turns a blank or non-numeric quantity into 0 rather than throwing.
                    XsUse.Xssl = CDec(Val(oRow("order_sl").ToString()))
                    XsUse.Text = oRow("spno").ToString()
                    ' nCount counts rows starting at 1, so only the final row passes True as
                    ' AddSp's last argument. For example, with three rows, rows 1 and 2 pass False
                    ' and row 3 passes True.
                    If nCount < dTab.Rows.Count Then
                        AddSp("销售", True, False, Nothing, Nothing, True, False)
                    Else
                        AddSp("销售", True, False, Nothing, Nothing, True, True)
                    End If
                    nCount = nCount + 1
                Next
                ' The Finally block repeats this reset. Even after an exception, XsUse is left
                ' with empty text and a quantity of 1, ready for the next manual entry.
                XsUse.Text = ""
                XsUse.Xssl = 1
            Catch ex As Exception
                ' A bad JSON reply, a missing column or an AddSp failure lands here. Items added
                ' before the failing row stay in the sale, and the error is logged and shown.
                Dim sErr As String = smartOneLight.Tools.get_Error_message(ex, "")
                smartOneLight.Tools.Write_Log(sErr, p_log_Bz, 1024000, "APP")
                smartOneLight.Tools.ShowErr(ex, "")
                Exit Sub
            Finally
                XsUse.Text = ""
                XsUse.Xssl = 1
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows a running form and calls DoEvents so the form paints before the blocking post, which
    ''' is given 20000 as its timeout argument. The reply is parsed into r_class and a copy is
    ''' returned. Any failure is logged with the prefix Sub_NB_Data, shown to the user, and turned
    ''' into a Nothing result.
    ''' </summary>
    Public Function Get_NB_POS_Data(ByVal sUrl As String, ByVal sPara As String) As smartOneLight.r_class
        Dim sResult As String
        Dim oResult As smartOneLight.r_class = Nothing
        Dim oRunning As New smartOneLight.running()
        Try
            oRunning.Text = "正在【提交】数据"
            oRunning.Show()
            System.Windows.Forms.Application.DoEvents()
            sResult = smartOneLight.Web_Tools.PostUrlData(sUrl, sPara, False, 20000)
            ' Whether the JSON helper throws on a bad reply or returns Nothing, the path ends in
            ' the Catch: a Nothing result makes the Copy call below throw. Callers therefore get
            ' Nothing, never an exception.
            oResult = CType(JsonClass.JsonTools.Json_To_Object_super(sResult, GetType(smartOneLight.r_class)), smartOneLight.r_class)
            Return oResult.Copy()
        Catch ex As Exception
            Dim sErr As String = ""
            sErr = "Sub_NB_Data" & vbCrLf & smartOneLight.Tools.get_Error_message(ex, "")
            smartOneLight.Tools.Write_Log(sErr, p_log_Bz, 1024000, "APP")
            smartOneLight.Tools.ShowErr(ex, "")
            Return Nothing
        Finally
            ' Runs on success and on failure, so the running form never stays on screen after the
            ' post.
            If oRunning IsNot Nothing Then
                oRunning.Dispose()
                oRunning = Nothing
            End If
            ' Return has already evaluated the copy before Finally runs, so clearing oResult does
            ' not affect the value the caller receives.
            oResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works out the points the member earns on the current sale. It needs at least one entry in
    ''' _SaleCardItems, because index 0 is read without a check. It returns one "jfje:total" string
    ''' per points row; if the card has no 积分 entry, it returns an empty list and leaves VipNowJf at
    ''' 0.
    ''' </summary>
    Public Function Get_Adv_Jf(ByVal sJzfs As String) As List(Of String)
        Dim lstJf As New List(Of String)
        Dim sType As String = ""
        Dim oJfItem As VipTableInfo.Yw_ListsInfo = Nothing
        XsUse.VipNowJf = 0
        make_New_Vip_Adv_JF_Table()
        Dim nTotal As Decimal, nJfje As Decimal
        ' The loop does not stop at the first match, so when several entries have the type 积分, the
        ' last one is the entry that gets updated.
        For Each oYw As VipTableInfo.Yw_ListsInfo In _SaleCardItems(0).Yw_lists
            sType = GetVipType(oYw)
            If sType = "积分" Then
                oJfItem = oYw
            End If
        Next
        If oJfItem Is Nothing Then
            Return lstJf
        Else
            ' Both fields are zeroed before recalculating, so running this again on the same sale
            ' replaces the earlier result instead of adding to it.
            oJfItem.value1.value = 0
            oJfItem.je1.value = 0
            For Each oXs As XsItemInfo In XsItems
                ' The amount is passed as text and converted back with CDec in Start_JF. Both
                ' conversions use the current culture, so the value survives the round trip.
                Start_JF(oXs.Sc0, CStr(oXs.Xs.xsje.value), sJzfs)
            Next
            calc_total_Jf_in_Tab()
            nTotal = 0
            nJfje = 0
            For Each oRow As DataRow In dTab_Jf.Rows
                nTotal = nTotal + Val(oRow("total").ToString())
                nJfje = nJfje + Val(oRow("jfje").ToString())
                ' Both values go through Val, which returns a Double, and are then formatted. For
                ' example, a row with jfje 10 and total 15 yields "10:15".
                lstJf.Add(Val(oRow("jfje").ToString()).ToString() & ":" & Val(oRow("total").ToString()).ToString())
            Next
            ' VipNowJf was set to 0 at the start of this call, so after this line it equals this
            ' sale's total.
            XsUse.VipNowJf += nTotal
            oJfItem.value1.value = nTotal
            oJfItem.je1.value = nJfje
            If dTab_Jf IsNot Nothing Then
                dTab_Jf.Dispose()
            End If
            Return lstJf
        End If
    End Function

    ''' <summary>
    ''' Builds the schema that calc_total_Jf_in_Tab reads: two text columns (id and jf_type) and
    ''' five decimal columns. The total column is left for the calculation to fill.
    ''' </summary>
    Private Sub make_New_Vip_Adv_JF_Table()
        dTab_Jf = New DataTable()
        dTab_Jf.Columns.Add("id", GetType(String))
        dTab_Jf.Columns.Add("jf_type", GetType(String))
        dTab_Jf.Columns.Add("xsje", GetType(Decimal))
        dTab_Jf.Columns.Add("jfje", GetType(Decimal))
        dTab_Jf.Columns.Add("jfds", GetType(Decimal))
        dTab_Jf.Columns.Add("jffb", GetType(Decimal))
        dTab_Jf.Columns.Add("total", GetType(Decimal))
    End Sub

    ''' <summary>
    ''' For each row, total = Int(xsje / jfje * jfds * jffb). For example, xsje 95, jfje 10, jfds 2
    ''' and jffb 1.5 give 9.5 * 2 * 1.5 = 28.5, stored as 28. Int rounds down, so -28.5 would become
    ''' -29. Blank cells read as 0 through Val. A jfje of 0 makes the Decimal division throw, and
    ''' nothing here catches it.
    ''' </summary>
    Private Sub calc_total_Jf_in_Tab()
        If dTab_Jf Is Nothing Then
            Exit Sub
        End If
        Dim nXsje As Decimal = 0
        Dim nJfje As Decimal = 0
        Dim nJfds As Decimal = 0
        Dim nJffb As Decimal = 0
        Dim nTotal As Decimal = 0
        For Each oRow As DataRow In dTab_Jf.Rows
            nXsje = CDec(Val(oRow("xsje").ToString()))
            nJfje = CDec(Val(oRow("jfje").ToString()))
            nJfds = CDec(Val(oRow("jfds").ToString()))
            nJffb = CDec(Val(oRow("jffb").ToString()))
            nTotal = nXsje / nJfje * nJfds * nJffb
            oRow("total") = Int(nTotal)
        Next
        ' Commits the computed totals so the table holds no pending row changes when Get_Adv_Jf
        ' reads it.
        dTab_Jf.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Sends the points trace lines from Start_JF to WriteString.
    ''' </summary>
    Private Sub W_Log(ByVal sString As String)
        WriteString(sString)
    End Sub

    ''' <summary>
    ''' Items that check_have_Lw flags are logged with ✘ marks and earn no points. All other items
    ''' log a blank separator line and a ✔ line before Calc_Jf works out their points from the
    ''' amount, converted back to Decimal.
    ''' </summary>
    Private Sub Start_JF(ByVal oSpInfo As seaPosTableInfo.sc0Info, ByVal nXsJe As String, ByVal sJzfs As String)
        If check_have_Lw(oSpInfo) Then
            W_Log(CStr("✘✘✘✘✘✘✘✘✘✘✘✘✘✘✘✘" + oSpInfo.spno.value + " " + oSpInfo.longmc.value + "被[例外],不能参加积分" + "✘✘✘✘✘✘✘✘✘✘✘✘✘✘✘✘"))
        Else
            W_Log("")
            W_Log(CStr("✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔" + oSpInfo.spno.value + " " + oSpInfo.longmc.value + "【可以参加积分】" + "✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔✔"))
            Calc_Jf(oSpInfo, CDec(nXsJe), sJzfs)
        End If
    End Sub
End Class
