Imports System.Xml.Serialization
Imports MicrocodeShared
Imports Esc_Print

''' <summary>
''' PrintList holds the configured printers and writes the whole list as XML to saveFile. Each
''' PrinterItem keeps a printer name, a template path, a logo and its Bm values. Calls must come in
''' order: LoadPrintTemplate builds each item's EscPrint from the sale settings, and only then can
''' printAid print, because EscPrint stays Nothing until it is loaded. Disabled items are skipped by
''' both the list and the item itself, so turning one off stops both loading and printing for it.
''' </summary>
<Serializable()> Public Class PrintList
    Private _items As New List(Of PrinterItem)
    Private _saveFile As String = ""
    Public Property items() As List(Of PrinterItem)
        Get
            Return _items
        End Get
        Set(value As List(Of PrinterItem))
            _items = value
        End Set
    End Property

    Public Property saveFile() As String
        Get
            Return _saveFile
        End Get
        Set(value As String)
            _saveFile = value
        End Set
    End Property

    ''' <summary>
    ''' The parent folder is created first so the writer can open a path that does not exist yet.
    ''' The writer is created before the Try, so a failure to open the file reaches the caller
    ''' instead of the message box. Errors during serialization are shown and give False, and the
    ''' file is closed in every case.
    ''' </summary>
    Public Function SaveToFile() As Boolean
        Dim sSavePath As String = My.Computer.FileSystem.GetParentPath(_saveFile)
        If Not My.Computer.FileSystem.DirectoryExists(sSavePath) Then
            My.Computer.FileSystem.CreateDirectory(sSavePath)
        End If
        Dim fs As New System.IO.StreamWriter(saveFile, False)
        Try
            ' XmlSerializer writes public read/write properties, so items, saveFile and each
            ' item's public properties are stored; the private EscPrint is not.
            Dim serializer As New XmlSerializer(GetType(PrintList))

            serializer.Serialize(fs, Me)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message())
            Return False
        Finally
            fs.Close()
            fs.Dispose()
        End Try
    End Function

    Public Sub LoadPrintTemplate(ByVal oXsSet As XsSetInfo, ByVal oPara As ParaInfoClass.ParaInfo)
        For Each oItem As PrinterItem In items
            If Not oItem.isEnabled Then
                Continue For
            End If
            oItem.LoadPrintTemplate(oXsSet, oPara)
        Next
    End Sub

    Public Sub printAid()
        For Each oitem As PrinterItem In items
            If Not oitem.isEnabled Then
                Continue For
            End If
            oitem.printAid()
        Next
    End Sub

End Class


<Serializable()> Public Class PrinterItem
    ''' <summary>
    ''' Stays Nothing until one of the Load methods runs; printAid depends on it being set.
    ''' </summary>
    Private EscPrint As PrintClass = Nothing
    Private _LogoFile As String = ""

    Private _BmId As String = ""
    ''' <summary>
    ''' Bmmc starts with a fixed non-empty label, so an item loaded without a Bmmc still passes a
    ''' name to PrintData.
    ''' </summary>
    Private _Bmmc As String = "后厨"

    Private _printerName As String = ""
    Private _printerTemplate As String = ""
    Private _isEnabled As Boolean = True

    ''' <summary>
    ''' Connects the sale object's FRX data and check callbacks, then builds an FRX_Class from the
    ''' template path, the data structure made for that template and the printer name. After
    ''' InitPrint it hands the class to EscPrint.
    ''' </summary>
    Public Sub Load_FRX_PrintTemplate(ByVal oXsSet As XsSetInfo, ByVal oPara As ParaInfoClass.ParaInfo)
        EscPrint = New PrintClass
        '--------------------------------------------
        Dim oFrx_Class As New FRX_Class
        EscPrint.MakeFRX_Data = AddressOf oXsSet.MakeFRX_Data
        EscPrint.CheckAidSendHave = AddressOf oXsSet.CheckAidSendHave
        oFrx_Class.FastPrintFile = printerTemplate
        oFrx_Class.dPrintData = oXsSet.make_FRX_Print_Data_Stru(printerTemplate)
        oFrx_Class.PrinterName = printerName
        oFrx_Class.InitPrint()
        EscPrint.oFRX = oFrx_Class

        '-----------------------------------------
    End Sub

    Public Sub LoadPrintTemplate(ByVal oXsSet As XsSetInfo, ByVal oPara As ParaInfoClass.ParaInfo)
        If Not isEnabled Then
            Return
        End If
        Dim ext As String = IO.Path.GetExtension(printerTemplate)

        ' UCase makes the test case-insensitive, so "menu.frx" and "Menu.FRX" both take the FRX
        ' path; any other extension, or none, takes the ini path.
        If UCase(ext) = ".FRX" Then
            Load_FRX_PrintTemplate(oXsSet, oPara)
        Else
            Load_Ini_PrintTemplate(oXsSet, oPara)
        End If
    End Sub
    ''' <summary>
    ''' Copies Bmmc and BmId into PrintData and connects four callbacks from the sale object before
    ''' loading the template. The image path is built from the printer name; a printer named K1
    ''' gives c:\K1.jpg.
    ''' </summary>
    Public Sub Load_Ini_PrintTemplate(ByVal oXsSet As XsSetInfo, ByVal oPara As ParaInfoClass.ParaInfo)
        EscPrint = New PrintClass
        EscPrint.PrintData.sSendBmMc = Bmmc
        EscPrint.PrintData.sSendBmId = BmId
        EscPrint.checkAidSendHave_ForOne = AddressOf oXsSet.CheckAidSendHave_ForOne
        EscPrint.CheckAidSendHave = AddressOf oXsSet.CheckAidSendHave
        EscPrint.ReplFieldValue = AddressOf oXsSet.ReplFieldValue
        EscPrint.GetForNum = AddressOf oXsSet.GetForNum
        EscPrint.LoadPrintAidFile(PrintClass.E_device.Printer, printerName, printerTemplate, logoFile, "c:\" & printerName & ".jpg", oPara)
    End Sub

    Public Sub printAid()
        If Not isEnabled Then
            Return
        End If
        ' BmId is passed on here, so items with different BmId values print separate output from
        ' the same sale data.
        EscPrint.PrintData.PrintDataV2ImageAid_ESC(BmId)
    End Sub

    Public Property logoFile() As String
        Get
            Return _LogoFile
        End Get
        Set(value As String)
            _LogoFile = value
        End Set
    End Property

    Public Property BmId() As String
        Get
            Return _BmId
        End Get
        Set(value As String)
            _BmId = value
        End Set
    End Property

    Public Property Bmmc() As String
        Get
            Return _Bmmc
        End Get
        Set(value As String)
            _Bmmc = value
        End Set
    End Property

    Public Property printerName() As String
        Get
            Return _printerName
        End Get
        Set(value As String)
            _printerName = value
        End Set
    End Property


    Public Property printerTemplate() As String
        Get
            Return _printerTemplate
        End Get
        Set(value As String)
            _printerTemplate = value
        End Set
    End Property


    ''' <summary>
    ''' New items start enabled, and a saved false value disables the item after it is reloaded.
    ''' </summary>
    Public Property isEnabled() As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            _isEnabled = value
        End Set
    End Property

End Class
