<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Vip_Fill_Pay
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Vip_Fill_Pay))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lab_quit = New System.Windows.Forms.Label()
        Me.butt_close = New System.Windows.Forms.PictureBox()
        Me.butt_xyk = New System.Windows.Forms.Button()
        Me.butt_cash = New System.Windows.Forms.Button()
        Me.butt_3Pay = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.butt_offline_WriteOff = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.butt_close, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Panel1.Controls.Add(Me.butt_offline_WriteOff)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.butt_xyk)
        Me.Panel1.Controls.Add(Me.butt_cash)
        Me.Panel1.Controls.Add(Me.butt_3Pay)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(454, 412)
        Me.Panel1.TabIndex = 0
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.lab_quit)
        Me.Panel2.Controls.Add(Me.butt_close)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 332)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(454, 80)
        Me.Panel2.TabIndex = 5
        '
        'lab_quit
        '
        Me.lab_quit.Font = New System.Drawing.Font("微软雅黑", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_quit.ForeColor = System.Drawing.Color.Silver
        Me.lab_quit.Location = New System.Drawing.Point(218, 40)
        Me.lab_quit.Name = "lab_quit"
        Me.lab_quit.Size = New System.Drawing.Size(152, 33)
        Me.lab_quit.TabIndex = 48
        Me.lab_quit.Text = "【按0退出】"
        Me.lab_quit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'butt_close
        '
        Me.butt_close.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butt_close.BackColor = System.Drawing.Color.Transparent
        Me.butt_close.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_close.Image = CType(resources.GetObject("butt_close.Image"), System.Drawing.Image)
        Me.butt_close.Location = New System.Drawing.Point(372, 3)
        Me.butt_close.Name = "butt_close"
        Me.butt_close.Size = New System.Drawing.Size(79, 74)
        Me.butt_close.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butt_close.TabIndex = 47
        Me.butt_close.TabStop = False
        '
        'butt_xyk
        '
        Me.butt_xyk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.butt_xyk.Font = New System.Drawing.Font("微软雅黑", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_xyk.ForeColor = System.Drawing.Color.Cyan
        Me.butt_xyk.Location = New System.Drawing.Point(229, 172)
        Me.butt_xyk.Name = "butt_xyk"
        Me.butt_xyk.Size = New System.Drawing.Size(192, 67)
        Me.butt_xyk.TabIndex = 4
        Me.butt_xyk.Text = "3:信用卡"
        Me.butt_xyk.UseVisualStyleBackColor = True
        '
        'butt_cash
        '
        Me.butt_cash.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.butt_cash.Font = New System.Drawing.Font("微软雅黑", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_cash.ForeColor = System.Drawing.Color.Cyan
        Me.butt_cash.Location = New System.Drawing.Point(31, 172)
        Me.butt_cash.Name = "butt_cash"
        Me.butt_cash.Size = New System.Drawing.Size(192, 67)
        Me.butt_cash.TabIndex = 3
        Me.butt_cash.Text = "2:现金"
        Me.butt_cash.UseVisualStyleBackColor = True
        '
        'butt_3Pay
        '
        Me.butt_3Pay.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.butt_3Pay.Font = New System.Drawing.Font("微软雅黑", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_3Pay.ForeColor = System.Drawing.Color.Lime
        Me.butt_3Pay.Location = New System.Drawing.Point(31, 82)
        Me.butt_3Pay.Name = "butt_3Pay"
        Me.butt_3Pay.Size = New System.Drawing.Size(390, 81)
        Me.butt_3Pay.TabIndex = 2
        Me.butt_3Pay.Text = "1:微信/支付宝/招行"
        Me.butt_3Pay.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Location = New System.Drawing.Point(0, 74)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(454, 2)
        Me.Label2.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Font = New System.Drawing.Font("微软雅黑", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(454, 74)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "(充值)支付方式"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_offline_WriteOff
        '
        Me.butt_offline_WriteOff.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(4, Byte), Integer))
        Me.butt_offline_WriteOff.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.butt_offline_WriteOff.Font = New System.Drawing.Font("微软雅黑", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_offline_WriteOff.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.butt_offline_WriteOff.Location = New System.Drawing.Point(31, 245)
        Me.butt_offline_WriteOff.Name = "butt_offline_WriteOff"
        Me.butt_offline_WriteOff.Size = New System.Drawing.Size(390, 81)
        Me.butt_offline_WriteOff.TabIndex = 6
        Me.butt_offline_WriteOff.Text = "4:线下核销码充值"
        Me.butt_offline_WriteOff.UseVisualStyleBackColor = False
        '
        'frm_Vip_Fill_Pay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 418)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Vip_Fill_Pay"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        CType(Me.butt_close, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents butt_3Pay As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents butt_xyk As System.Windows.Forms.Button
    Friend WithEvents butt_cash As System.Windows.Forms.Button
    Friend WithEvents butt_close As System.Windows.Forms.PictureBox
    Friend WithEvents lab_quit As System.Windows.Forms.Label
    Friend WithEvents butt_offline_WriteOff As System.Windows.Forms.Button

End Class
