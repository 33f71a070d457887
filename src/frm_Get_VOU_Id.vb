Public Class frm_Get_VOU_Id
    ''' <summary>
    ''' _CheckTime is the interval in milliseconds between speed checks. _key_Jg_Time is the longest
    ''' allowed gap between keystrokes; Load always replaces its value.
    ''' </summary>
    Public _CheckTime As Integer = 100, _key_Jg_Time As Integer = 220
    Public Para As ParaInfoClass.ParaInfo = Nothing
    Public Delegate Sub DD_textClear()
    ''' <summary>
    ''' The timer raises its Elapsed event on the form's thread, and speed clears the text box
    ''' through this delegate with Me.Invoke.
    ''' </summary>
    Public d_textClear As DD_textClear = New DD_textClear(AddressOf textClear) ' 保护控件用
    Dim dkey As Boolean = False
    Dim timer As Timers.Timer
    Dim oWatch_Key As New Stopwatch
    Public Enum Get_Vou_Mode
        Scan
        Canc
    End Enum
    Dim _Scan_Mode As Get_Vou_Mode = Get_Vou_Mode.Scan
    ''' <summary>
    ''' The key code that cancels the dialog from the text box; at -1 it matches no key until the
    ''' caller sets it.
    ''' </summary>
    Public CancKeyNum As Integer = -1
    ''' <summary>
    ''' Holds the result: the typed text after OK, an empty string after Cancel.
    ''' </summary>
    Public sDynamic_Id As String = ""

    Private Sub textClear()
        text_DId.Text = ""
    End Sub

    Public Property Scan_mode As Get_Vou_Mode
        Set(value As Get_Vou_Mode)
            ' The setter always reloads the colours and images, even when the mode is unchanged.
            _Scan_Mode = value
            Select Case value
                Case Get_Vou_Mode.Scan
                    lab_Show.ForeColor = Color.White
                    lab_Show.Text = "请扫描【活动码】"
                    lab_Key_ms.Text = "【按F6键】切换到【撤销模式】"
                    p_Top.BackgroundImage = My.Resources.Main
                    T_Panel.BackgroundImage = My.Resources.Main
                    p_All.BackgroundImage = My.Resources.Main_Mid
                    OK_Button.ForeColor = Color.White
                    Cancel_Button.ForeColor = Color.White
                    pic_Vou.Image = My.Resources.红包3

                Case Get_Vou_Mode.Canc
                    lab_Show.ForeColor = Color.Black
                    lab_Show.Text = "撤销【活动码占用】"
                    lab_Key_ms.Text = "【按F6键】切换到【扫描模式】"
                    p_Top.BackgroundImage = My.Resources.C_Main
                    T_Panel.BackgroundImage = My.Resources.C_Main
                    p_All.BackgroundImage = My.Resources.C_Main_Mid
                    OK_Button.ForeColor = Color.Black
                    Cancel_Button.ForeColor = Color.Black
                    pic_Vou.Image = My.Resources.Canc2
            End Select
        End Set

        Get
            Return _Scan_Mode
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        sDynamic_Id = text_DId.Text
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        sDynamic_Id = ""
        Me.Close()
    End Sub


    Private Sub text_DId_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles text_DId.KeyDown
        ' This check runs before the F6 check, so a CancKeyNum of F6 closes the dialog instead of
        ' switching mode.
        If e.KeyCode = CancKeyNum Then
            Cancel_Button_Click(Nothing, Nothing)
        End If

        If e.KeyCode = Keys.F6 Then
            If Scan_mode = Get_Vou_Mode.Scan Then
                Scan_mode = Get_Vou_Mode.Canc
            Else
                Scan_mode = Get_Vou_Mode.Scan
            End If
        End If
    End Sub

    Private Sub frm_Get_VOU_Id_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If timer IsNot Nothing Then
            ' The loop body runs at most once because of Exit While, and the timer is released
            ' only if it is still running.
            While timer.Enabled = True
                timer.Stop()
                timer.Dispose()
                timer = Nothing
                Exit While
            End While
        End If

        If oWatch_Key IsNot Nothing Then
            oWatch_Key.Stop()
            oWatch_Key = Nothing
        End If
    End Sub

    Private Sub frm_Get_VOU_Id_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        timer = New Timers.Timer
        timer.Interval = _CheckTime
        timer.SynchronizingObject = Me
        ' Removing the handler before adding it keeps speed attached once per tick. The timer
        ' stays stopped until StartCheckScan decides.
        RemoveHandler timer.Elapsed, AddressOf speed
        AddHandler timer.Elapsed, AddressOf speed
        timer.Stop()

        Dim s As String = "300"
        ' Without Para, or with a non-numeric value, the gap falls back to 300 ms; an ini value of
        ' "250" gives 250 ms.
        If Para IsNot Nothing Then s = smartOneLight.Tools.RIni(Para.WcfParaSetupFile, "会员卡", "按键速度检测", "300")
        If Not IsNumeric(s) Then s = "300"
        _key_Jg_Time = Val(s)

        StartCheckScan()
    End Sub
    Private Sub StartCheckScan()
        ' With no Para the speed check always runs; otherwise it runs only when vipScanMode is
        ' true.
        If Para Is Nothing Then
            timer.Start()
            Exit Sub
        End If

        If CBool(Para.vipScanMode.Value) Then
            timer.Start()
        End If
    End Sub
    Private Sub speed(ByVal send As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Stopping the timer while the handler runs prevents overlapping ticks. The first tick
        ' only starts the stopwatch.
        If timer Is Nothing OrElse oWatch_Key Is Nothing Then Exit Sub
        timer.Stop()
        If oWatch_Key.IsRunning = False Then
            oWatch_Key.Start()
            timer.Start()
            Exit Sub
        End If

        ' Every keypress restarts the stopwatch. With a 300 ms limit and a tick every 100 ms, a
        ' 400 ms pause between keys wipes the text, while scanner keys a few ms apart survive.
        ' Text left untouched for more than the limit is also cleared, so a code must be confirmed
        ' soon after it is entered.
        If oWatch_Key.ElapsedMilliseconds > _key_Jg_Time Then
            Me.Invoke(d_textClear)
            oWatch_Key.Reset()
            oWatch_Key.Start()
        End If
        timer.Start()
    End Sub

    Private Sub frm_Get_Dynamic_Id_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown, p_All.MouseDown, p_Bottom.MouseDown, p_Top.MouseDown, T_Panel.MouseDown, pic_Vou.MouseDown, lab_Show.MouseDown, lab_Xx.MouseDown
        IxdeTroTools.DropForm_No_Title(Me.Handle)
    End Sub

    Private Sub text_DId_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles text_DId.KeyPress
        dkey = True
        If oWatch_Key.IsRunning = False Then oWatch_Key.Start()
        ' Reset followed by Start measures the gap from this key.
        oWatch_Key.Reset()
        oWatch_Key.Start()
    End Sub

    Private Sub text_DId_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles text_DId.Leave
        ' Focus is pulled back so that scanner input always lands here, and SelectAll lets the
        ' next scan replace the old text.
        text_DId.Focus()
        text_DId.SelectAll()
    End Sub
End Class
