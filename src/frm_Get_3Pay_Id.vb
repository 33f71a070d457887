Imports System.Windows.Forms

''' <summary>
''' Asks for a payment code and shows the amount set through Je. A typed code, or one handed to
''' get_ScanCode_Over, is submitted through OK_Button_Click. That handler stores the text in
''' sDynamic_Id for the caller and accepts it only if it is numeric. Every way out, OK or cancel,
''' first calls close_face_Input to shut the optional face scanner. Load starts Timer1, whose first
''' tick runs Use_Face_Input once.
''' </summary>
Public Class frm_Get_3Pay_Id
    Private _Je As Decimal = 0
    Public p_Use_Face_Scan As String        '是否打开了人脸支付的扫描电子眼

    Public Property p_com_port As String = ""       '423 扫描枪的com口
    Public Property p_com_BaudRate As Integer = 9600        '423 扫描枪的通讯速率
    Private oFace_Pay As YL_Face_Pay.YL_Face_Pay            '人脸识别
    Private oCom_Read As YL_Face_Pay.RS232_Tools            '新开端口 的com read

    Private oCom As New IO.Ports.SerialPort
    Public CancKeyNum As Integer = -1                        '取消按键 的keynum

    Public sDynamic_Id As String = ""
    Public Property Je() As Decimal
        Get
            Return _Je
        End Get
        Set(ByVal Value As Decimal)
            _Je = Value
            ' The format keeps at least one integer digit and two decimals, so 5 shows as "￥ 5.00"
            ' and 0.5 as "￥ 0.50".
            lab_Je.Text = "￥ " & Format(_Je, "######0.00")
        End Set
    End Property
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK

        sDynamic_Id = text_DId.Text
        close_face_Input()      '关闭 人脸扫描 
        ' A non-numeric code such as "" or "12A" is replaced by an "ERR:" message holding the bad
        ' text, and the box is cleared for another try.
        If IsNumeric(sDynamic_Id) = False Then          '不是数字 
            sDynamic_Id = "ERR:扫描的支付码不正确!!!->[" & sDynamic_Id.ToString & "]"
            text_DId.Text = ""
            text_DId.Focus()
            Exit Sub
        End If
        Me.Close()
    End Sub
    '
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        sDynamic_Id = ""
        close_face_Input()      '关闭 人脸扫描 
        Me.Close()
    End Sub

    Private Sub text_DId_KeyDown(sender As Object, e As KeyEventArgs) Handles text_DId.KeyDown
        ' The default of -1 matches no key code, so no custom cancel key applies until a caller
        ' sets CancKeyNum; Enter is tested separately afterwards.
        If CInt(e.KeyCode) = CancKeyNum Then            '取消 按键
            Call Cancel_Button_Click(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.Enter Then
            Call OK_Button_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub frm_Get_Dynamic_Id_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown, _
        p_Bottom.MouseDown, p_All.MouseDown, lab_Je.MouseDown, lab_Show.MouseDown, lab_Xx.MouseDown, p_Top.MouseDown, T_Panel.MouseDown
        DropForm_No_Title(Me.Handle)
    End Sub

    Private Sub Use_Face_Input()
        Dim ua, ub, uc As Boolean


    End Sub

    Private Sub get_ScanCode_Over(sCode As String)         '扫到 支付码
        If sCode.Trim = "" Then Exit Sub
        ' UCase makes the "ERR:" prefix check case-insensitive; such text goes to lab_Err and is
        ' never submitted.
        If Mid(UCase(sCode), 1, 4) = "ERR:" Then            '有错误信息
            lab_Err.Text = sCode
            Exit Sub
        End If
        text_DId.Text = sCode

        Call OK_Button_Click(Nothing, Nothing)
    End Sub

    Private Sub close_face_Input()
        ' The scanner is closed only when p_Use_Face_Scan is "Y" in any case and oFace_Pay exists.
        If UCase(p_Use_Face_Scan) <> "Y" Then Exit Sub
        If oFace_Pay Is Nothing Then Exit Sub
        oFace_Pay.Close_scan(oCom, oCom_Read)
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Stopping first means the tick runs just once after Load.
        Timer1.Stop()

        Call Use_Face_Input()
    End Sub

    Private Sub frm_Get_3Pay_Id_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Timer1.Start()
    End Sub
End Class
