Imports System.IO
Imports ParaInfoClass
Imports ProcInfoClass
Imports seaPosTableInfo
Imports smartOneLight
Partial Public Class XsSetInfo
    Implements IDisposable
#Region "外部使用"


    ''' <summary>
    ''' Builds one xs_canc row from the current sale in XsUse and writes the same statement to the
    ''' local database and then to the cloud one. XsUse must be set before calling. Each call gets a
    ''' new Guid id, so calling it twice records two cancellations.
    ''' </summary>
    Public Sub Make_Xs_Canc(sCanc_Mode As String, sCanc_ms As String, nCanc_Je As String)
        Dim sSql As String = ""
        ' Each {name} token is replaced by plain text substitution. Text values sit inside single
        ' quotes and have their own quotes doubled, so a value such as O'Neil becomes O''Neil. The
        ' {je} amount is left unquoted because it is written as a number.
        sSql = "insert into xs_canc (id,ny,sc,jqh,sky,canc_mode,canc_ms,je,ctime,server_date,server_time) values ('{id}','{ny}','{sc}','{jqh}','{sky}','{canc_mode}','{canc_ms}',{je},'{ctime}','{server_date}','{server_time}')"
        sSql = Replace(sSql, "{id}", Guid.NewGuid.ToString)
        sSql = Replace(sSql, "{ny}", Replace(XsUse.Ny, "'", "''"))
        sSql = Replace(sSql, "{sc}", Replace(XsUse.Sc, "'", "''"))
        sSql = Replace(sSql, "{jqh}", Replace(XsUse.Jqh, "'", "''"))
        sSql = Replace(sSql, "{sky}", Replace(XsUse.Sky, "'", "''"))
        sSql = Replace(sSql, "{canc_mode}", Replace(sCanc_Mode, "'", "''"))
        sSql = Replace(sSql, "{canc_ms}", Replace(sCanc_ms, "'", "''"))
        ' ctime takes only the local clock time of day, with no date part.
        sSql = Replace(sSql, "{ctime}", Format(Date.Now, "HH:mm:ss"))
        ' The server date and time columns get the tokens @CHGDATE@ and @CHGTIME@, not values
        ' from this machine: the data layer puts the store's own date and time in their place.
        sSql = Replace(sSql, "{server_date}", "@CHGDATE@")
        sSql = Replace(sSql, "{server_time}", "@CHGTIME@")
        sSql = Replace(sSql, "{canc_ms}", Replace(sCanc_ms, "'", "''"))
        ' The amount is parsed before anything is written, so an empty or non-numeric nCanc_Je
        ' throws FormatException and no row reaches either database. Invariant culture with
        ' thousands allowed turns " 1,234.50 " into 1234.50, and the next line writes it back with
        ' a dot as the decimal separator whatever the machine locale is.
        Dim nJe As Decimal = Decimal.Parse(nCanc_Je.Trim, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture)
        sSql = Replace(sSql, "{je}", nJe.ToString(Globalization.CultureInfo.InvariantCulture))
        ' The local insert runs first. If it throws, the cloud insert is not reached. AccXs stays
        ' in Cloud mode after this method returns.
        AccXs.SetMode(IAccSqliteInterFace.E_SetMode.Local_M)
        AccXs.RunSqlIud(sSql)
        AccXs.SetMode(IAccSqliteInterFace.E_SetMode.Cloud_M)
        AccXs.RunSqlIud(sSql)
    End Sub

    ''' <summary>
    ''' Passes its four arguments unchanged to ShowVipFormFix subscribers. With no handler attached
    ''' it does nothing. Its sMode parameter hides the public sMode field.
    ''' </summary>
    Public Sub ShowFormFix(sTitle As String, ByVal sShow As String, sMode As String, dClose As Boolean)
        RaiseEvent ShowVipFormFix(sTitle, sShow, sMode, dClose)
    End Sub
    '打印辅助接口
#Region "打印辅助接口"
    ''' <summary>
    ''' Rebuilds PrintAidList from the usePrintAid setting. When the setting is off, the list is
    ''' cleared so PrintAid skips. When it is on, PrintList.Xml is read from the folder one level
    ''' above the application base.
    ''' </summary>
    Public Sub LoadPrintAidList(oXsUse As XsUseInfo)
        If Not oXsUse.isTrue(oXsUse.Para.usePrintAid.Value) Then
            PrintAidList = Nothing
        Else
            Dim sPath As String = IO.Path.GetFullPath(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "..\")
            PrintAidList = IxdeTroTools.LoadPrintListFromFile(sPath & "\PrintList.Xml")
            ' A failed load leaves PrintAidList as Nothing, and the template step is skipped.
            If (PrintAidList Is Nothing) Then Exit Sub
            ' The template is bound to this sale object and to the current parameters, so it
            ' prints from whatever state this object holds when printAid runs.
            PrintAidList.LoadPrintTemplate(Me, oXsUse.Para)
        End If
    End Sub
    ''' <summary>
    ''' Prints only when LoadPrintAidList has produced a list. The setting is checked again here, so
    ''' switching usePrintAid off after loading also stops printing. It also returns early when NoXs
    ''' reports true.
    ''' </summary>
    Public Sub PrintAid(oXsUse As XsUseInfo)
        If Not oXsUse.isTrue(oXsUse.Para.usePrintAid.Value) Then Exit Sub

        If PrintAidList Is Nothing Then Exit Sub

        If NoXs() Then Exit Sub
        PrintAidList.printAid()
    End Sub
#End Region

    ''' <summary>
    ''' Kept out of XML serialization. The value is stored in _NowKey.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public Property NowProcItem As ProcInfoClass.ProcItem
        Get
            Return _NowKey
        End Get
        Set(value As ProcInfoClass.ProcItem)
            _NowKey = value
        End Set
    End Property

#End Region
    '收银刷卡储值时存放的卡
    <Xml.Serialization.XmlElement("SaleCardItems", Type:=GetType(XsCardItemInfo))>
    Public Property SaleCardItems As List(Of XsCardItemInfo)
        Get
            Return _SaleCardItems
        End Get
        Set(value As List(Of XsCardItemInfo))
            _SaleCardItems = value
        End Set
    End Property
    <Xml.Serialization.XmlElement("JzCardItems", Type:=GetType(XsCardItemInfo))>
    Public Property JzCardItems As List(Of XsCardItemInfo)
        Get
            Return _JzCardItems
        End Get
        Set(value As List(Of XsCardItemInfo))
            _JzCardItems = value
        End Set
    End Property
    ''' <summary>
    ''' Critical and GlobalSale have no XML attributes, so they serialize under their own property
    ''' names.
    ''' </summary>
    Public Property Critical As CxCritical.Criticals
        Get
            Return _Critical
        End Get
        Set(value As CxCritical.Criticals)
            _Critical = value
        End Set
    End Property
    Public Property GlobalSale As GlobalSaleS
        Get
            Return _GlobalSale
        End Get
        Set(value As GlobalSaleS)
            _GlobalSale = value
        End Set
    End Property

    '------------------------------------------------------------
    '事件
    '------------------------------------------------------------


    '普通商品,删除结束


    ''' <summary>
    ''' Appends one timestamped line to Alipay\yyyyMMdd\yyyyMMdd_AliPay.Log under the application
    ''' base, creating the day folder when it is missing. A new file starts each calendar day.
    ''' </summary>
    Public Shared Sub WriteAliPay(ByVal sText As String)
        Dim sFile As String = ""
        Dim sr As StreamWriter = Nothing
        Dim sTmp As String = ""


        Dim sMode As String = "APP"

        Try
            sFile = (System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Alipay\" &
                     Format(DateTime.Now, "yyyyMMdd") & "\" & Format(DateTime.Now, "yyyyMMdd") & "_AliPay.Log")
            If (Not System.IO.Directory.Exists((System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Alipay\" &
                                                Format(DateTime.Now, "yyyyMMdd")))) Then
                System.IO.Directory.CreateDirectory((System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Alipay\" &
                                                     Format(DateTime.Now, "yyyyMMdd")))
            End If
            If (sMode = "APP") Then
                ' Opens the file in append mode with the system default ANSI encoding, so earlier
                ' entries for the day are kept.
                sr = New StreamWriter(sFile, True, System.Text.Encoding.Default)
            Else
                sr = New StreamWriter(sFile, False, System.Text.Encoding.Default)
            End If

            ' The timestamp uses the current culture's format. Because sText is followed by
            ' vbNewLine and WriteLine adds another line break, each entry is followed by a blank
            ' line.
            sr.WriteLine(System.DateTime.Now.ToString + ":" & sText & vbNewLine)
        Catch ex As Exception
            ' Failures are reported through Tools.ShowErr and are not rethrown, so a logging error
            ' never stops the payment flow.
            Tools.ShowErr(ex, "")
        Finally
            ' Runs on success and failure alike, so the file handle is always released.
            If Not (sr Is Nothing) Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        End Try
    End Sub
    Public Shared Sub WriteString(ByVal sText As String)
        If String.IsNullOrEmpty(sText) Then Return

        Dim sFile As String = ""
        Dim sr As StreamWriter = Nothing
        Dim sTmp As String = ""


        Dim sMode As String = "APP"

        Try
            ' Writes to the same daily Log folder as WriteError, but to a separate _List.Log file.
            sFile = (System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" &
                     Format(DateTime.Now, "yyyyMMdd") & "\" & Format(DateTime.Now, "yyyyMMdd") & "_List.Log")
            If (Not System.IO.Directory.Exists((System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" &
                                                Format(DateTime.Now, "yyyyMMdd")))) Then
                System.IO.Directory.CreateDirectory((System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" &
                                                     Format(DateTime.Now, "yyyyMMdd")))
            End If
            If (sMode = "APP") Then
                sr = New StreamWriter(sFile, True, System.Text.Encoding.Default)
            Else
                sr = New StreamWriter(sFile, False, System.Text.Encoding.Default)
            End If

            sr.WriteLine(System.DateTime.Now.ToString + ":" & sText & vbNewLine)
        Catch ex As Exception
            Tools.ShowErr(ex, "")
        Finally
            If Not (sr Is Nothing) Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Writes an exception report framed by banner lines to Log\yyyyMMdd\yyyyMMdd.Log, appending to
    ''' that day's file. oEx may be Nothing, in which case only sText is written.
    ''' </summary>
    Public Shared Sub WriteError(oEx As Exception, Optional sText As String = "")

        Dim sFile As String = ""
        Dim sr As StreamWriter = Nothing
        Dim sTmp As String = ""


        Dim sMode As String = "APP"

        Try
            sFile = (System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" &
                     Format(DateTime.Now, "yyyyMMdd") & "\" & Format(DateTime.Now, "yyyyMMdd") & ".Log")
            If (Not System.IO.Directory.Exists((System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" &
                                                Format(DateTime.Now, "yyyyMMdd")))) Then
                System.IO.Directory.CreateDirectory((System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" &
                                                     Format(DateTime.Now, "yyyyMMdd")))
            End If
            If (sMode = "APP") Then
                sr = New StreamWriter(sFile, True, System.Text.Encoding.Default)
            Else
                sr = New StreamWriter(sFile, False, System.Text.Encoding.Default)
            End If

            sTmp = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbNewLine
            ' Extra context text is added only when it has non-blank content.
            If (sText.Trim <> "") Then sTmp = sTmp & sText & vbNewLine
            If Not (oEx Is Nothing) Then
                sTmp = sTmp & "[Error:]" + DateTime.Now.ToString & vbNewLine
                sTmp = sTmp & "[错误源]" + oEx.Source + vbNewLine
                sTmp = sTmp & "[堆栈跟踪]" + oEx.StackTrace + vbNewLine
                sTmp = sTmp & "[1级错误描述]" + oEx.Message + vbNewLine
                ' Only one level of inner exception is recorded. Deeper inner exceptions are not
                ' written.
                If Not (oEx.InnerException Is Nothing) Then
                    sTmp = sTmp & "[2级错误描述]" + oEx.InnerException.Message + vbNewLine
                    If (Not oEx.InnerException.Source Is Nothing) Then
                        sTmp = sTmp & "[2级Source]" + oEx.InnerException.Source.ToString + vbNewLine
                    End If
                End If
            End If
            sTmp = sTmp & "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx" & vbNewLine
            sr.WriteLine(sTmp)
        Catch ex As Exception
            sTmp = ""
            If Not (ex Is Nothing) Then
                sTmp = sTmp & "[Error:]" + DateTime.Now.ToString & vbNewLine
                sTmp = sTmp & "[错误源]" + ex.Source + vbNewLine
                sTmp = sTmp & "[堆栈跟踪]" + ex.StackTrace + vbNewLine
                sTmp = sTmp & "[1级错误描述]" + ex.Message + vbNewLine
                If Not (ex.InnerException Is Nothing) Then
                    sTmp = sTmp & "[2级错误描述]" + ex.InnerException.Message + vbNewLine
                    If (Not ex.InnerException.Source Is Nothing) Then
                        sTmp = sTmp & "[2级Source]" + ex.InnerException.Source.ToString + vbNewLine
                    End If
                End If
            End If
            MsgBox(sTmp)
        Finally
            If Not (sr Is Nothing) Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The property is XjZkItems, but its XML element name is XsZkItems, so saved sale files use
    ''' that name.
    ''' </summary>
    <Xml.Serialization.XmlElement("XsZkItems", Type:=GetType(XjZkItemInfo))>
    Public Property XjZkItems As List(Of XjZkItemInfo)
        Get
            Return _XjZkItems
        End Get
        Set(value As List(Of XjZkItemInfo))
            _XjZkItems = value
        End Set
    End Property

    <Xml.Serialization.XmlElement("XsItems", Type:=GetType(XsItemInfo))>
    Public Property XsItems As List(Of XsItemInfo)
        Get
            Return _XsItems
        End Get
        Set(value As List(Of XsItemInfo))
            _XsItems = value
        End Set
    End Property
    <Xml.Serialization.XmlElement("XsFkItems", Type:=GetType(XsfkItemInfo))>
    Public Property XsFkItems As List(Of XsfkItemInfo)
        Get
            Return _XsFkItems
        End Get
        Set(value As List(Of XsfkItemInfo))
            _XsFkItems = value
        End Set
    End Property
    ''' <summary>
    ''' The current sale line and current payment line are runtime pointers. They are not
    ''' serialized, so they are empty after deserializing until they are set again.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Public Property NowXs As XsItemInfo
        Get
            Return _NowXs
        End Get
        Set(value As XsItemInfo)
            _NowXs = value
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public Property NowXsfk As XsfkItemInfo
        Get
            Return _NowXsFk
        End Get
        Set(value As XsfkItemInfo)
            _NowXsFk = value
        End Set
    End Property

End Class
