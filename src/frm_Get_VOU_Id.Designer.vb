<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Get_VOU_Id
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Get_VOU_Id))
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.p_All = New System.Windows.Forms.Panel()
        Me.lab_Key_ms = New System.Windows.Forms.Label()
        Me.lab_Xx = New System.Windows.Forms.Label()
        Me.p_Bottom = New System.Windows.Forms.Panel()
        Me.T_Panel = New System.Windows.Forms.TableLayoutPanel()
        Me.p_Top = New System.Windows.Forms.Panel()
        Me.pic_Vou = New System.Windows.Forms.PictureBox()
        Me.lab_Show = New System.Windows.Forms.Label()
        Me.text_DId = New System.Windows.Forms.TextBox()
        Me.p_All.SuspendLayout()
        Me.p_Bottom.SuspendLayout()
        Me.T_Panel.SuspendLayout()
        Me.p_Top.SuspendLayout()
        CType(Me.pic_Vou, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.BackColor = System.Drawing.Color.Transparent
        Me.OK_Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OK_Button.FlatAppearance.BorderSize = 5
        Me.OK_Button.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.OK_Button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OK_Button.Font = New System.Drawing.Font("微软雅黑", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.OK_Button.ForeColor = System.Drawing.Color.White
        Me.OK_Button.Location = New System.Drawing.Point(24, 5)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(0)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(235, 71)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.TabStop = False
        Me.OK_Button.Text = "确定"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.BackColor = System.Drawing.Color.Transparent
        Me.Cancel_Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.FlatAppearance.BorderSize = 6
        Me.Cancel_Button.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.Cancel_Button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Cancel_Button.Font = New System.Drawing.Font("微软雅黑", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Cancel_Button.ForeColor = System.Drawing.Color.White
        Me.Cancel_Button.Location = New System.Drawing.Point(309, 5)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(235, 71)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.TabStop = False
        Me.Cancel_Button.Text = "取消"
        Me.Cancel_Button.UseVisualStyleBackColor = False
        '
        'p_All
        '
        Me.p_All.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.p_All.BackgroundImage = CType(resources.GetObject("p_All.BackgroundImage"), System.Drawing.Image)
        Me.p_All.Controls.Add(Me.lab_Key_ms)
        Me.p_All.Controls.Add(Me.lab_Xx)
        Me.p_All.Controls.Add(Me.p_Bottom)
        Me.p_All.Controls.Add(Me.p_Top)
        Me.p_All.Controls.Add(Me.text_DId)
        Me.p_All.Dock = System.Windows.Forms.DockStyle.Fill
        Me.p_All.Location = New System.Drawing.Point(2, 2)
        Me.p_All.Name = "p_All"
        Me.p_All.Size = New System.Drawing.Size(569, 327)
        Me.p_All.TabIndex = 5
        '
        'lab_Key_ms
        '
        Me.lab_Key_ms.AutoSize = True
        Me.lab_Key_ms.BackColor = System.Drawing.Color.Transparent
        Me.lab_Key_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Key_ms.ForeColor = System.Drawing.Color.Yellow
        Me.lab_Key_ms.Location = New System.Drawing.Point(151, 110)
        Me.lab_Key_ms.Name = "lab_Key_ms"
        Me.lab_Key_ms.Size = New System.Drawing.Size(295, 27)
        Me.lab_Key_ms.TabIndex = 5
        Me.lab_Key_ms.Text = "【按F6键】切换到【撤销模式】"
        '
        'lab_Xx
        '
        Me.lab_Xx.AutoSize = True
        Me.lab_Xx.BackColor = System.Drawing.Color.Transparent
        Me.lab_Xx.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Xx.ForeColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.lab_Xx.Location = New System.Drawing.Point(45, 210)
        Me.lab_Xx.Name = "lab_Xx"
        Me.lab_Xx.Size = New System.Drawing.Size(476, 27)
        Me.lab_Xx.TabIndex = 4
        Me.lab_Xx.Text = "(输入激活条码后【按回车键】确认【按Esc键】取消)"
        '
        'p_Bottom
        '
        Me.p_Bottom.BackColor = System.Drawing.Color.SteelBlue
        Me.p_Bottom.Controls.Add(Me.T_Panel)
        Me.p_Bottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.p_Bottom.Location = New System.Drawing.Point(0, 246)
        Me.p_Bottom.Name = "p_Bottom"
        Me.p_Bottom.Size = New System.Drawing.Size(569, 81)
        Me.p_Bottom.TabIndex = 3
        '
        'T_Panel
        '
        Me.T_Panel.BackColor = System.Drawing.Color.Green
        Me.T_Panel.BackgroundImage = CType(resources.GetObject("T_Panel.BackgroundImage"), System.Drawing.Image)
        Me.T_Panel.ColumnCount = 2
        Me.T_Panel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.T_Panel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.T_Panel.Controls.Add(Me.OK_Button, 0, 0)
        Me.T_Panel.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.T_Panel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.T_Panel.Location = New System.Drawing.Point(0, 0)
        Me.T_Panel.Name = "T_Panel"
        Me.T_Panel.RowCount = 1
        Me.T_Panel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.T_Panel.Size = New System.Drawing.Size(569, 81)
        Me.T_Panel.TabIndex = 1
        '
        'p_Top
        '
        Me.p_Top.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.p_Top.BackgroundImage = CType(resources.GetObject("p_Top.BackgroundImage"), System.Drawing.Image)
        Me.p_Top.Controls.Add(Me.pic_Vou)
        Me.p_Top.Controls.Add(Me.lab_Show)
        Me.p_Top.Dock = System.Windows.Forms.DockStyle.Top
        Me.p_Top.ForeColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.p_Top.Location = New System.Drawing.Point(0, 0)
        Me.p_Top.Name = "p_Top"
        Me.p_Top.Size = New System.Drawing.Size(569, 100)
        Me.p_Top.TabIndex = 1
        '
        'pic_Vou
        '
        Me.pic_Vou.BackColor = System.Drawing.Color.Transparent
        Me.pic_Vou.Image = CType(resources.GetObject("pic_Vou.Image"), System.Drawing.Image)
        Me.pic_Vou.Location = New System.Drawing.Point(0, 0)
        Me.pic_Vou.Name = "pic_Vou"
        Me.pic_Vou.Size = New System.Drawing.Size(109, 100)
        Me.pic_Vou.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pic_Vou.TabIndex = 6
        Me.pic_Vou.TabStop = False
        '
        'lab_Show
        '
        Me.lab_Show.BackColor = System.Drawing.Color.Transparent
        Me.lab_Show.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lab_Show.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lab_Show.Font = New System.Drawing.Font("微软雅黑", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Show.ForeColor = System.Drawing.Color.Black
        Me.lab_Show.Location = New System.Drawing.Point(0, 0)
        Me.lab_Show.Name = "lab_Show"
        Me.lab_Show.Size = New System.Drawing.Size(569, 100)
        Me.lab_Show.TabIndex = 1
        Me.lab_Show.Tag = ""
        Me.lab_Show.Text = "请扫描【活动码】"
        Me.lab_Show.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'text_DId
        '
        Me.text_DId.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.text_DId.Font = New System.Drawing.Font("微软雅黑", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.text_DId.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.text_DId.Location = New System.Drawing.Point(1, 147)
        Me.text_DId.Name = "text_DId"
        Me.text_DId.Size = New System.Drawing.Size(566, 54)
        Me.text_DId.TabIndex = 0
        Me.text_DId.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'frm_Get_VOU_Id
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(573, 331)
        Me.ControlBox = False
        Me.Controls.Add(Me.p_All)
        Me.ForeColor = System.Drawing.Color.Lime
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frm_Get_VOU_Id"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.p_All.ResumeLayout(False)
        Me.p_All.PerformLayout()
        Me.p_Bottom.ResumeLayout(False)
        Me.T_Panel.ResumeLayout(False)
        Me.p_Top.ResumeLayout(False)
        CType(Me.pic_Vou, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents T_Panel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents p_Top As System.Windows.Forms.Panel
    Friend WithEvents lab_Show As System.Windows.Forms.Label
    Friend WithEvents text_DId As System.Windows.Forms.TextBox
    Friend WithEvents p_Bottom As System.Windows.Forms.Panel
    Friend WithEvents lab_Xx As System.Windows.Forms.Label
    Friend WithEvents p_All As System.Windows.Forms.Panel
    Friend WithEvents pic_Vou As System.Windows.Forms.PictureBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents lab_Key_ms As System.Windows.Forms.Label
End Class
