Imports System.IO
Imports System.Reflection
Imports IxdeTro
Imports ParaInfoClass
Imports MicrocodeShared.MicrocodeStrIoClass

''' <summary>
''' The till's part: sets the engine up over a work folder, sells the codes given ("code" or
''' "qty*code"), pays the total in cash, checks out, and prints what the engine produced.
''' </summary>
Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Example.exe <work folder> [qty*]code ...")
            Return 2
        End If
        Dim sWork As String = Path.GetFullPath(args(0))
        If AppDomain.CurrentDomain.FriendlyName <> "till" Then Return TillDomain(sWork).ExecuteAssembly(Assembly.GetExecutingAssembly.Location, args)
        Dim oSet As XsSetInfo = MakeTill(sWork)
        For Each sCode As String In args.Skip(1)
            Dim sQty As String = "", sSp As String = ""
            If sCode.Contains("*") Then sQty = sCode.Split("*"c)(0) : sSp = sCode.Split("*"c)(1) Else sQty = "1" : sSp = sCode
            oSet.XsUse.Text = sQty ' the quantity is keyed in as the till does: text, then SetXssl's rules
            oSet.XsUse.SetXssl()
            oSet.XsUse.Text = sSp
            Console.WriteLine("AddSp " & sCode & ": " & oSet.AddSp())
        Next
        Return Checkout(oSet, sWork)
    End Function

    ''' <summary>
    ''' The till's domain. The engine keeps Sale.Ini one folder above the program, so its base is
    ''' &lt;work&gt;/bin; the program's own assemblies (and the forms' resource reader) are found in the
    ''' program's folder through PrivateBinPath (Mono takes a folder outside the base).
    ''' </summary>
    Public Function TillDomain(ByVal sWork As String) As AppDomain
        Dim sBin As String = Path.Combine(sWork, "bin") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sBin)
        Dim oSetup As New AppDomainSetup With {.ApplicationBase = sBin, .PrivateBinPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)}
        Return AppDomain.CreateDomain("till", Nothing, oSetup)
    End Function

    ''' <summary>Everything a sale needs, over the folder sWork (created from the shipped schema when new).</summary>
    Public Function MakeTill(ByVal sWork As String) As XsSetInfo
        Dim sExe As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Dim sData As String = Path.Combine(sExe, "Data")
        If Not File.Exists(Path.Combine(sWork, "Para.Ini")) Then File.Copy(Path.Combine(sExe, "Para.Ini"), Path.Combine(sWork, "Para.Ini"))
        If Not File.Exists(Path.Combine(sWork, "receipt.txt")) Then File.Copy(Path.Combine(sExe, "receipt.txt"), Path.Combine(sWork, "receipt.txt"))

        Dim oPara As New ParaInfo
        Dim sIni As String = Path.Combine(sWork, "Para.Ini")
        For nKey As Integer = 0 To Ini.NumKeys(sIni, "Para") - 1
            Dim sKey As String = Ini.GetKey(sIni, "Para", nKey)
            Dim oItem As ParaItem = TryCast(GetType(ParaInfo).GetProperty(sKey).GetValue(oPara), ParaItem)
            oItem.Value = GetS.RIni(sIni, "Para", sKey, "")
        Next

        Dim oAcc As New DbFactory.DbFactory(sWork, "Acc.db", Path.Combine(sData, "Acc.sql"))
        Dim oAccXs As New DbFactory.DbFactory(sWork, "XsNy.db", Path.Combine(sData, "AccXs.sql"))
        oAccXs.LocalFile = Path.Combine(sWork, "XsNy.db")
        oAccXs.SharedFile = Path.Combine(sWork, "XsShared.db")
        oAccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
        oAccXs.CheckTableExist("xs") ' the sales store is made from its own schema before the main database reads it
        oAcc.LocalFile = oAccXs.LocalFile
        If Not oAcc.CheckDbisExists() Then oAcc.RunSqlIud(File.ReadAllText(Path.Combine(sExe, "items.sql")))

        Dim oUse As New XsUseInfo
        oUse.Para = oPara
        oUse.NowKey = New SkyCodeInfo(oPara.Scno.Value, oPara.Skjno.Value, "001", "Cashier", "", Format(Date.Now, "yyyy-MM-dd"), "", "")
        oUse.LoadSale()
        AddHandler oUse.DisplayTextChanged, Sub(sText, oMode) Console.WriteLine("Display: " & sText)

        Dim oSet As New XsSetInfo(oPara.Scno.Value)
        oSet.XsUse = oUse
        oSet.SetAcc(oAcc, oAccXs)
        oSet.Vou_Item = New VOU_Class(oSet)
        oSet.cstTimeTab = oAcc.GetDataTable("select * from csttime", "csttime")
        oSet.spCxGroupTab = oAcc.GetDataTable("select * from spgroupmx", "spgroupmx")
        oSet.GetPassword = Function(sTitle) Ask(sTitle)
        oSet.GetCardId = Function(sMode) {sMode, "VIP", Ask("Card")}
        oSet.EscPrint = Device(oSet, oPara, "Receipt", "receipt.txt")
        oSet.EscDisPlay = Device(oSet, oPara, "Display", "receipt.txt")
        oSet.EscOpenBox = Device(oSet, oPara, "Drawer", "receipt.txt")
        AddHandler oSet.ShowMust, Sub(sText) Console.WriteLine("ShowMust: " & sText)
        AddHandler oSet.XsItemAdded, Sub(oItem)
                                         oSet.NowXs = oItem
                                         Console.WriteLine("Added: " & oItem.Xs.spno.value & " " & oItem.Xs.longmc.value)
                                     End Sub
        AddHandler oSet.EJzOk, Sub(sMode) Console.WriteLine("Checked out, next lsh " & oUse.Lsh)
        AddHandler oSet.JzError, Sub(dVip, sId) Console.WriteLine("JzError " & sId)
        Return oSet
    End Function

    Private Function Device(ByVal oSet As XsSetInfo, ByVal oPara As ParaInfo, ByVal sName As String, ByVal sTemplate As String) As Esc_Print.PrintClass
        Dim oPrint As New Esc_Print.PrintClass
        oPrint.ReplFieldValue = AddressOf oSet.ReplFieldValue
        oPrint.GetForNum = AddressOf oSet.GetForNum
        oPrint.LoadPrintAidFile(Esc_Print.PrintClass.E_device.Printer, sName, Path.Combine("..", sTemplate), "", "", oPara)
        Return oPrint
    End Function

    Private Function Ask(ByVal sTitle As String) As String
        Console.Write(sTitle & ": ")
        Return If(Console.ReadLine(), "")
    End Function

    ''' <summary>Pays the total in cash, checks out, and prints the lines, the receipt and the rows written.</summary>
    Public Function Checkout(ByVal oSet As XsSetInfo, ByVal sWork As String) As Integer
        Dim nTotal As Decimal = oSet.Hjje(XsSetInfo.HjMode.XS)
        For Each oItem As XsItemInfo In oSet.XsItems
            Console.WriteLine(String.Format("{0} {1} {2} x {3} = {4}", oItem.Xs.spno.value, oItem.Xs.longmc.value, oItem.Xs.xssl.value, oItem.Xs.xsdj.value, oItem.Xs.xsje.value))
        Next
        Console.WriteLine("Total: " & nTotal.ToString("0.00"))
        If oSet.XsItems.Count = 0 Then Return 1
        oSet.XsUse.Text = nTotal.ToString
        Dim sReceipt As String = Path.Combine(sWork, "bin", "EscOut", "Receipt.txt")
        Dim nOld As Integer = If(File.Exists(sReceipt), File.ReadAllText(sReceipt).Length, 0)
        oSet.JzFs("XJJZ", "")
        oSet.JzOk()
        If File.Exists(sReceipt) Then Console.WriteLine("Receipt:" & vbLf & File.ReadAllText(sReceipt).Substring(nOld))
        oSet.AccXs.SetMode(IAccSqliteInterFace.E_SetMode.XsNy)
        For Each sSql As String In {"select lsh, spno, xssl, xsdj, xsje from xs", "select lsh, fkfs, fkxx, fkje, zqje from xsfk"}
            For Each oRow As DataRow In oSet.AccXs.GetDataTable(sSql, "rows").Rows
                Console.WriteLine(sSql.Split(" "c).Last & ": " & String.Join(" | ", oRow.ItemArray))
            Next
        Next
        Return 0
    End Function
End Module
