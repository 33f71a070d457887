' Stand-in for the IC card reader SDK's card dialogs (ICCard_APP.frmScanICCard, frm_Update_OtherM1, frmOldConvertToNewV1): small forms that read and write the cards of the stand-in's card file.

Namespace ICCard_APP

    Public Delegate Function D_IC_Convert(ByVal oIC As ICProperty) As String

    ''' <summary>
    ''' A small dialog over the reader: the card number is typed (or scanned) into the box and Enter
    ''' presents the card; when StandIn.Ini [ICCard] OnReader names a card, that card lies on the reader
    ''' and is taken as soon as the dialog shows. It then does IC_Work_Type on ICMaker.TempIC_Property:
    ''' Read/_不限 fill it from the card; XsSub takes Subje/Subjf off the card, _充值 adds Fillje/Filljf,
    ''' ChangeJF takes XfJe off and adds JfDs (the points earned). Writing needs the same card as the one
    ''' held and enough balance and points. It closes with OK when done, with Cancel on Esc or _CancKey;
    ''' a failure shows in the dialog (and a message box with _ShowMsgBox), or cancels when the card was
    ''' on the reader.
    ''' </summary>
    Public Class frmScanICCard
        Inherits Form

        Public Delegate Function D_CheckICState(ByVal oIc As ICProperty) As String

        Public Enum E_ICWorkType
            Read
            _不限
            XsSub
            _充值
            ChangeJF
        End Enum

        Public Class C_ICMaker
            Public TempIC_Property As ICProperty
        End Class

        Public ICType As E_ICType
        Public _CancKey As Integer = Keys.Escape
        Public _ShowMsgBox As Boolean = True
        Public IC_Work_Type As E_ICWorkType = E_ICWorkType.Read
        Public ReadOnly ICMaker As New C_ICMaker
        Public sPassword As String = ""
        Public nPort As Integer
        Public CompanyID As String = ""

        Private ReadOnly dCheck As D_CheckICState
        Friend ReadOnly txtId As New TextBox
        Friend ReadOnly lblMsg As New Label

        Public Sub New(ByVal dCheckState As D_CheckICState)
            dCheck = dCheckState
            ICForms.Build(Me, "IC卡", "请把卡放到感应区(或输入卡号按回车)", lblMsg, txtId)
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            Dim sOn As String = CardFile.OnReader()
            If sOn = "" Then Return
            txtId.Text = sOn
            If Not DoWork(sOn) Then DialogResult = DialogResult.Cancel
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Escape OrElse e.KeyValue = _CancKey Then
                DialogResult = DialogResult.Cancel
            ElseIf e.KeyCode = Keys.Enter AndAlso txtId.Text.Trim <> "" Then
                e.Handled = True
                If Not DoWork(txtId.Text.Trim) AndAlso _ShowMsgBox Then MessageBox.Show(lblMsg.Text, Text)
            End If
        End Sub

        ''' <summary>Does the work on card sId; True and DialogResult OK when it was done.</summary>
        Private Function DoWork(ByVal sId As String) As Boolean
            Dim sMsg As String = Work(sId)
            If sMsg = "" Then
                DialogResult = DialogResult.OK
                Return True
            End If
            lblMsg.Text = sMsg
            Return False
        End Function

        Private Function Work(ByVal sId As String) As String
            Dim oHeld As ICProperty = ICMaker.TempIC_Property
            If oHeld Is Nothing Then oHeld = New ICProperty : ICMaker.TempIC_Property = oHeld
            Dim oCard As New ICProperty
            Dim sMsg As String = CardFile.ReadCard(sId, oCard, ICType, sPassword, CompanyID)
            oHeld._LastState = oCard._LastState
            If sMsg <> "" Then Return sMsg
            If oCard.getIcState = ICProperty.E_IcNotUse.Success AndAlso dCheck IsNot Nothing Then
                sMsg = dCheck(oCard)
                If sMsg <> "OK" Then Return sMsg
            End If
            If IC_Work_Type = E_ICWorkType.Read OrElse IC_Work_Type = E_ICWorkType._不限 Then
                oHeld.LoadFrom(sId)
                oHeld.nIcState = oCard.getIcState
                Return ""
            End If
            If oCard.getIcState <> ICProperty.E_IcNotUse.Success Then Return "此IC卡:" & oCard.getIcState.ToString
            If UCase(oHeld.vipInfo.vipId) <> UCase(sId) Then Return "此IC卡不是当前的IC卡"
            Dim nJe As Decimal = 0, nJf As Decimal = 0
            Select Case IC_Work_Type
                Case E_ICWorkType.XsSub
                    nJe = -oHeld.Subje : nJf = -oHeld.Subjf
                Case E_ICWorkType._充值
                    nJe = oHeld.Fillje : nJf = oHeld.Filljf
                Case E_ICWorkType.ChangeJF
                    nJe = -oHeld.XfJe : nJf = oHeld.JfDs
            End Select
            If oCard.VipCash.Cash_data_Syje + nJe < 0 Then Return "卡内余额不足:" & oCard.VipCash.Cash_data_Syje.ToString
            If oCard.VipHy.Hy_data_TotalJf + nJf < 0 Then Return "卡内积分不足:" & oCard.VipHy.Hy_data_TotalJf.ToString
            CardFile.Write(sId, "syje", oCard.VipCash.Cash_data_Syje + nJe)
            CardFile.Write(sId, "jf", oCard.VipHy.Hy_data_TotalJf + nJf)
            oHeld.LoadFrom(sId)
            oHeld.nIcState = ICProperty.E_IcNotUse.Success
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Upgrades a card of another company (an M1 card whose company id or key differs) in place: it
    ''' takes this reader's company id, password and kind and is marked as upgraded. d_ConvertOK records
    ''' the upgrade first; the card is written only when it answers "OK".
    ''' </summary>
    Public Class frm_Update_OtherM1
        Inherits Form

        Public d_ConvertOK As D_IC_Convert
        Public ICType As E_ICType
        Public sPassword As String = ""
        Public nPort As Integer
        Public CompanyID As String = ""
        Friend ReadOnly txtId As New TextBox
        Friend ReadOnly lblMsg As New Label

        Public Sub New()
            ICForms.Build(Me, "IC卡升级(M1)", "请放上需要升级的卡(或输入卡号按回车)", lblMsg, txtId)
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            If CardFile.OnReader() = "" Then Return
            txtId.Text = CardFile.OnReader()
            If Not Upgrade() Then DialogResult = DialogResult.Cancel
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Escape Then DialogResult = DialogResult.Cancel
            If e.KeyCode = Keys.Enter Then e.Handled = True : Upgrade()
        End Sub

        Private Function Upgrade() As Boolean
            Dim sId As String = txtId.Text.Trim
            Dim oIC As New ICProperty
            Dim sMsg As String = CardFile.ReadCard(sId, oIC, ICType, sPassword, CompanyID)
            If sMsg = "" AndAlso oIC.getIcState = ICProperty.E_IcNotUse.Success Then sMsg = "此IC卡不需要升级"
            If sMsg = "" Then sMsg = ICForms.Convert(oIC, d_ConvertOK)
            If sMsg = "" Then
                ICForms.WriteNew(sId, sId, ICType, sPassword, CompanyID)
                DialogResult = DialogResult.OK
                Return True
            End If
            lblMsg.Text = sMsg
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Moves an old card (of another kind, e.g. SLE4442) onto a new card of this reader's kind: the new
    ''' card (typed into the second box, or StandIn.Ini [ICCard] NewCard) gets the old card's member data,
    ''' balance and points, and the old card is marked X so that it no longer reads.
    ''' </summary>
    Public Class frmOldConvertToNewV1
        Inherits Form

        Public d_ConvertOK As D_IC_Convert
        Public ICType As E_ICType
        Public sPassword As String = ""
        Public nPort As Integer
        Public CompanyID As String = ""
        Friend ReadOnly txtId As New TextBox
        Friend ReadOnly txtNew As New TextBox
        Friend ReadOnly lblMsg As New Label

        Public Sub New()
            ICForms.Build(Me, "旧卡换新卡", "旧卡号 / 新卡号(回车确认)", lblMsg, txtId)
            txtNew.SetBounds(12, 80, 300, 24)
            Controls.Add(txtNew)
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            txtNew.Text = CardFile.Setting("NewCard", "")
            If CardFile.OnReader() = "" OrElse txtNew.Text = "" Then Return
            txtId.Text = CardFile.OnReader()
            If Not Convert() Then DialogResult = DialogResult.Cancel
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Escape Then DialogResult = DialogResult.Cancel
            If e.KeyCode = Keys.Enter Then e.Handled = True : Convert()
        End Sub

        Private Function Convert() As Boolean
            Dim sOld As String = txtId.Text.Trim, sNew As String = txtNew.Text.Trim
            Dim oIC As New ICProperty
            Dim sMsg As String = CardFile.ReadCard(sOld, oIC, ICType, sPassword, CompanyID)
            If sMsg = "" AndAlso CardFile.Read(sOld, "type", "") = ICType.ToString Then sMsg = "此卡不是旧卡,不需要转换"
            If sMsg = "" AndAlso (sNew = "" OrElse sNew = sOld OrElse CardFile.Exists(sNew)) Then sMsg = "新卡号为空或已经使用:" & sNew
            If sMsg = "" Then
                oIC.vipInfo.vipId = sNew
                sMsg = ICForms.Convert(oIC, d_ConvertOK)
            End If
            If sMsg = "" Then
                ICForms.WriteNew(sOld, sNew, ICType, sPassword, CompanyID)
                CardFile.Write(sOld, "up", "X")
                DialogResult = DialogResult.OK
                Return True
            End If
            lblMsg.Text = sMsg
            Return False
        End Function
    End Class

    Friend Module ICForms

        Sub Build(ByVal frm As Form, ByVal sTitle As String, ByVal sPrompt As String, ByVal lblMsg As Label, ByVal txtId As TextBox)
            frm.Text = sTitle
            frm.KeyPreview = True
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterScreen
            frm.ClientSize = New Size(324, 116)
            frm.MaximizeBox = False : frm.MinimizeBox = False
            lblMsg.Text = sPrompt
            lblMsg.SetBounds(12, 12, 300, 32)
            txtId.SetBounds(12, 48, 300, 24)
            frm.Controls.Add(lblMsg)
            frm.Controls.Add(txtId)
        End Sub

        ''' <summary>Asks the caller to record the conversion: "" when it answered "OK", else its answer.</summary>
        Function Convert(ByVal oIC As ICProperty, ByVal dConvert As D_IC_Convert) As String
            If dConvert Is Nothing Then Return ""
            Dim s As String = dConvert(oIC)
            Return If(s = "OK", "", s)
        End Function

        ''' <summary>Writes card sNew from card sFrom's data with this reader's kind, password and company.</summary>
        Sub WriteNew(ByVal sFrom As String, ByVal sNew As String, ByVal nType As E_ICType, ByVal sPassword As String, ByVal sCompanyID As String)
            For Each sKey As String In {"mid", "mc", "gm", "syje", "jf", "jfsale", "jfds", "hyj", "zk"}
                Dim sValue As String = CardFile.Read(sFrom, sKey, Nothing)
                If sValue IsNot Nothing Then CardFile.Write(sNew, sKey, sValue)
            Next
            CardFile.Write(sNew, "type", nType.ToString)
            CardFile.Write(sNew, "password", sPassword)
            CardFile.Write(sNew, "qyid", sCompanyID)
            CardFile.Write(sNew, "up", "U")
        End Sub
    End Module

End Namespace
