<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Select3Pay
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Select3Pay))
        Me.p_Top = New System.Windows.Forms.Panel()
        Me.lab_Show = New System.Windows.Forms.Label()
        Me.lab_Je = New System.Windows.Forms.Label()
        Me.p_Bottom = New System.Windows.Forms.Panel()
        Me.p_All = New System.Windows.Forms.Panel()
        Me.lab_cmb_num = New System.Windows.Forms.Label()
        Me.butt_jdpay = New System.Windows.Forms.Label()
        Me.lab_Cmb = New System.Windows.Forms.Label()
        Me.butt_JDPAY_ms = New System.Windows.Forms.Label()
        Me.butt_wanjika_ms = New System.Windows.Forms.Label()
        Me.butt_YLPay = New System.Windows.Forms.Label()
        Me.butt_wanjika = New System.Windows.Forms.Label()
        Me.butt_YLpay_ms = New System.Windows.Forms.Label()
        Me.butt_baidupay = New System.Windows.Forms.Label()
        Me.butt_baiduPay_ms = New System.Windows.Forms.Label()
        Me.butt_epay = New System.Windows.Forms.Label()
        Me.butt_epay_ms = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.butt_QQpay = New System.Windows.Forms.Label()
        Me.butt_QQpayMs = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.butt_Quit_ms = New System.Windows.Forms.Label()
        Me.butt_Quit = New System.Windows.Forms.Label()
        Me.butt_WeiXinPay_ms = New System.Windows.Forms.Label()
        Me.butt_alipay_ms = New System.Windows.Forms.Label()
        Me.butt_WeiXinPay = New System.Windows.Forms.Label()
        Me.butt_AliPay = New System.Windows.Forms.Label()
        Me.pic_Barcode1 = New System.Windows.Forms.PictureBox()
        Me.p_Top.SuspendLayout()
        Me.p_Bottom.SuspendLayout()
        Me.p_All.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pic_Barcode1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'p_Top
        '
        Me.p_Top.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.p_Top.Controls.Add(Me.lab_Show)
        Me.p_Top.Dock = System.Windows.Forms.DockStyle.Top
        Me.p_Top.ForeColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.p_Top.Location = New System.Drawing.Point(0, 0)
        Me.p_Top.Name = "p_Top"
        Me.p_Top.Size = New System.Drawing.Size(677, 62)
        Me.p_Top.TabIndex = 1
        '
        'lab_Show
        '
        Me.lab_Show.BackColor = System.Drawing.Color.SteelBlue
        Me.lab_Show.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lab_Show.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lab_Show.Font = New System.Drawing.Font("微软雅黑", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Show.ForeColor = System.Drawing.Color.White
        Me.lab_Show.Location = New System.Drawing.Point(0, 0)
        Me.lab_Show.Name = "lab_Show"
        Me.lab_Show.Size = New System.Drawing.Size(677, 62)
        Me.lab_Show.TabIndex = 1
        Me.lab_Show.Text = "请选择第三方支付方式"
        Me.lab_Show.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lab_Je
        '
        Me.lab_Je.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lab_Je.Font = New System.Drawing.Font("微软雅黑", 42.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Je.ForeColor = System.Drawing.Color.White
        Me.lab_Je.Location = New System.Drawing.Point(0, 0)
        Me.lab_Je.Name = "lab_Je"
        Me.lab_Je.Size = New System.Drawing.Size(677, 75)
        Me.lab_Je.TabIndex = 2
        Me.lab_Je.Text = "0.00"
        Me.lab_Je.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'p_Bottom
        '
        Me.p_Bottom.BackColor = System.Drawing.Color.SteelBlue
        Me.p_Bottom.Controls.Add(Me.lab_Je)
        Me.p_Bottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.p_Bottom.Location = New System.Drawing.Point(0, 474)
        Me.p_Bottom.Name = "p_Bottom"
        Me.p_Bottom.Size = New System.Drawing.Size(677, 75)
        Me.p_Bottom.TabIndex = 3
        '
        'p_All
        '
        Me.p_All.BackColor = System.Drawing.Color.White
        Me.p_All.Controls.Add(Me.lab_cmb_num)
        Me.p_All.Controls.Add(Me.butt_jdpay)
        Me.p_All.Controls.Add(Me.lab_Cmb)
        Me.p_All.Controls.Add(Me.butt_JDPAY_ms)
        Me.p_All.Controls.Add(Me.butt_wanjika_ms)
        Me.p_All.Controls.Add(Me.butt_YLPay)
        Me.p_All.Controls.Add(Me.butt_wanjika)
        Me.p_All.Controls.Add(Me.butt_YLpay_ms)
        Me.p_All.Controls.Add(Me.butt_baidupay)
        Me.p_All.Controls.Add(Me.butt_baiduPay_ms)
        Me.p_All.Controls.Add(Me.butt_epay)
        Me.p_All.Controls.Add(Me.butt_epay_ms)
        Me.p_All.Controls.Add(Me.PictureBox1)
        Me.p_All.Controls.Add(Me.butt_QQpay)
        Me.p_All.Controls.Add(Me.butt_QQpayMs)
        Me.p_All.Controls.Add(Me.Label2)
        Me.p_All.Controls.Add(Me.Label1)
        Me.p_All.Controls.Add(Me.butt_Quit_ms)
        Me.p_All.Controls.Add(Me.butt_Quit)
        Me.p_All.Controls.Add(Me.butt_WeiXinPay_ms)
        Me.p_All.Controls.Add(Me.butt_alipay_ms)
        Me.p_All.Controls.Add(Me.butt_WeiXinPay)
        Me.p_All.Controls.Add(Me.butt_AliPay)
        Me.p_All.Controls.Add(Me.pic_Barcode1)
        Me.p_All.Controls.Add(Me.p_Bottom)
        Me.p_All.Controls.Add(Me.p_Top)
        Me.p_All.Dock = System.Windows.Forms.DockStyle.Fill
        Me.p_All.Location = New System.Drawing.Point(2, 2)
        Me.p_All.Name = "p_All"
        Me.p_All.Size = New System.Drawing.Size(677, 549)
        Me.p_All.TabIndex = 5
        '
        'lab_cmb_num
        '
        Me.lab_cmb_num.BackColor = System.Drawing.Color.SlateBlue
        Me.lab_cmb_num.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lab_cmb_num.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_cmb_num.ForeColor = System.Drawing.Color.White
        Me.lab_cmb_num.Location = New System.Drawing.Point(166, 258)
        Me.lab_cmb_num.Name = "lab_cmb_num"
        Me.lab_cmb_num.Size = New System.Drawing.Size(129, 34)
        Me.lab_cmb_num.TabIndex = 28
        Me.lab_cmb_num.Text = "按[6]"
        Me.lab_cmb_num.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_jdpay
        '
        Me.butt_jdpay.BackColor = System.Drawing.Color.RoyalBlue
        Me.butt_jdpay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_jdpay.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_jdpay.ForeColor = System.Drawing.Color.Yellow
        Me.butt_jdpay.Location = New System.Drawing.Point(166, 218)
        Me.butt_jdpay.Name = "butt_jdpay"
        Me.butt_jdpay.Size = New System.Drawing.Size(129, 34)
        Me.butt_jdpay.TabIndex = 26
        Me.butt_jdpay.Text = "按[5]"
        Me.butt_jdpay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lab_Cmb
        '
        Me.lab_Cmb.BackColor = System.Drawing.Color.SlateBlue
        Me.lab_Cmb.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lab_Cmb.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Cmb.ForeColor = System.Drawing.Color.White
        Me.lab_Cmb.Location = New System.Drawing.Point(320, 258)
        Me.lab_Cmb.Name = "lab_Cmb"
        Me.lab_Cmb.Size = New System.Drawing.Size(337, 34)
        Me.lab_Cmb.TabIndex = 27
        Me.lab_Cmb.Text = "招行支付"
        Me.lab_Cmb.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_JDPAY_ms
        '
        Me.butt_JDPAY_ms.BackColor = System.Drawing.Color.RoyalBlue
        Me.butt_JDPAY_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_JDPAY_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_JDPAY_ms.ForeColor = System.Drawing.Color.Yellow
        Me.butt_JDPAY_ms.Location = New System.Drawing.Point(320, 218)
        Me.butt_JDPAY_ms.Name = "butt_JDPAY_ms"
        Me.butt_JDPAY_ms.Size = New System.Drawing.Size(337, 34)
        Me.butt_JDPAY_ms.TabIndex = 25
        Me.butt_JDPAY_ms.Text = "京东钱包"
        Me.butt_JDPAY_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_wanjika_ms
        '
        Me.butt_wanjika_ms.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.butt_wanjika_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_wanjika_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_wanjika_ms.ForeColor = System.Drawing.Color.White
        Me.butt_wanjika_ms.Location = New System.Drawing.Point(320, 379)
        Me.butt_wanjika_ms.Name = "butt_wanjika_ms"
        Me.butt_wanjika_ms.Size = New System.Drawing.Size(337, 34)
        Me.butt_wanjika_ms.TabIndex = 13
        Me.butt_wanjika_ms.Text = "万集卡支付"
        Me.butt_wanjika_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_YLPay
        '
        Me.butt_YLPay.BackColor = System.Drawing.Color.Green
        Me.butt_YLPay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_YLPay.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_YLPay.ForeColor = System.Drawing.Color.White
        Me.butt_YLPay.Location = New System.Drawing.Point(166, 180)
        Me.butt_YLPay.Name = "butt_YLPay"
        Me.butt_YLPay.Size = New System.Drawing.Size(129, 34)
        Me.butt_YLPay.TabIndex = 24
        Me.butt_YLPay.Text = "按[4]"
        Me.butt_YLPay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_wanjika
        '
        Me.butt_wanjika.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.butt_wanjika.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_wanjika.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_wanjika.ForeColor = System.Drawing.Color.White
        Me.butt_wanjika.Location = New System.Drawing.Point(166, 379)
        Me.butt_wanjika.Name = "butt_wanjika"
        Me.butt_wanjika.Size = New System.Drawing.Size(129, 34)
        Me.butt_wanjika.TabIndex = 14
        Me.butt_wanjika.Text = "按[9]"
        Me.butt_wanjika.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_YLpay_ms
        '
        Me.butt_YLpay_ms.BackColor = System.Drawing.Color.Green
        Me.butt_YLpay_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_YLpay_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_YLpay_ms.ForeColor = System.Drawing.Color.White
        Me.butt_YLpay_ms.Location = New System.Drawing.Point(320, 180)
        Me.butt_YLpay_ms.Name = "butt_YLpay_ms"
        Me.butt_YLpay_ms.Size = New System.Drawing.Size(337, 34)
        Me.butt_YLpay_ms.TabIndex = 23
        Me.butt_YLpay_ms.Text = "银联钱包"
        Me.butt_YLpay_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_baidupay
        '
        Me.butt_baidupay.BackColor = System.Drawing.Color.DimGray
        Me.butt_baidupay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_baidupay.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_baidupay.ForeColor = System.Drawing.Color.White
        Me.butt_baidupay.Location = New System.Drawing.Point(166, 338)
        Me.butt_baidupay.Name = "butt_baidupay"
        Me.butt_baidupay.Size = New System.Drawing.Size(129, 34)
        Me.butt_baidupay.TabIndex = 22
        Me.butt_baidupay.Text = "按[8]"
        Me.butt_baidupay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_baiduPay_ms
        '
        Me.butt_baiduPay_ms.BackColor = System.Drawing.Color.DimGray
        Me.butt_baiduPay_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_baiduPay_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_baiduPay_ms.ForeColor = System.Drawing.Color.White
        Me.butt_baiduPay_ms.Location = New System.Drawing.Point(320, 338)
        Me.butt_baiduPay_ms.Name = "butt_baiduPay_ms"
        Me.butt_baiduPay_ms.Size = New System.Drawing.Size(337, 34)
        Me.butt_baiduPay_ms.TabIndex = 21
        Me.butt_baiduPay_ms.Text = "百度支付"
        Me.butt_baiduPay_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_epay
        '
        Me.butt_epay.BackColor = System.Drawing.Color.Gray
        Me.butt_epay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_epay.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_epay.ForeColor = System.Drawing.Color.White
        Me.butt_epay.Location = New System.Drawing.Point(166, 298)
        Me.butt_epay.Name = "butt_epay"
        Me.butt_epay.Size = New System.Drawing.Size(129, 34)
        Me.butt_epay.TabIndex = 20
        Me.butt_epay.Text = "按[7]"
        Me.butt_epay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_epay_ms
        '
        Me.butt_epay_ms.BackColor = System.Drawing.Color.Gray
        Me.butt_epay_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_epay_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_epay_ms.ForeColor = System.Drawing.Color.White
        Me.butt_epay_ms.Location = New System.Drawing.Point(320, 298)
        Me.butt_epay_ms.Name = "butt_epay_ms"
        Me.butt_epay_ms.Size = New System.Drawing.Size(337, 34)
        Me.butt_epay_ms.TabIndex = 19
        Me.butt_epay_ms.Text = "翼支付"
        Me.butt_epay_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(16, 321)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(121, 99)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 18
        Me.PictureBox1.TabStop = False
        '
        'butt_QQpay
        '
        Me.butt_QQpay.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.butt_QQpay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_QQpay.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_QQpay.ForeColor = System.Drawing.Color.Black
        Me.butt_QQpay.Location = New System.Drawing.Point(166, 143)
        Me.butt_QQpay.Name = "butt_QQpay"
        Me.butt_QQpay.Size = New System.Drawing.Size(129, 34)
        Me.butt_QQpay.TabIndex = 17
        Me.butt_QQpay.Text = "按[3]"
        Me.butt_QQpay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_QQpayMs
        '
        Me.butt_QQpayMs.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.butt_QQpayMs.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_QQpayMs.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_QQpayMs.ForeColor = System.Drawing.Color.Black
        Me.butt_QQpayMs.Location = New System.Drawing.Point(320, 143)
        Me.butt_QQpayMs.Name = "butt_QQpayMs"
        Me.butt_QQpayMs.Size = New System.Drawing.Size(337, 34)
        Me.butt_QQpayMs.TabIndex = 16
        Me.butt_QQpayMs.Text = "QQ支付"
        Me.butt_QQpayMs.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label2.Font = New System.Drawing.Font("微软雅黑", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(149, 471)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(525, 2)
        Me.Label2.TabIndex = 15
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label1.Font = New System.Drawing.Font("微软雅黑", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(147, 415)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(525, 2)
        Me.Label1.TabIndex = 12
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_Quit_ms
        '
        Me.butt_Quit_ms.BackColor = System.Drawing.Color.Black
        Me.butt_Quit_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_Quit_ms.Font = New System.Drawing.Font("微软雅黑", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_Quit_ms.ForeColor = System.Drawing.Color.White
        Me.butt_Quit_ms.Location = New System.Drawing.Point(166, 420)
        Me.butt_Quit_ms.Name = "butt_Quit_ms"
        Me.butt_Quit_ms.Size = New System.Drawing.Size(131, 44)
        Me.butt_Quit_ms.TabIndex = 11
        Me.butt_Quit_ms.Text = "按[0]或Esc"
        Me.butt_Quit_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_Quit
        '
        Me.butt_Quit.BackColor = System.Drawing.Color.Black
        Me.butt_Quit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_Quit.Font = New System.Drawing.Font("微软雅黑", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_Quit.ForeColor = System.Drawing.Color.White
        Me.butt_Quit.Location = New System.Drawing.Point(320, 420)
        Me.butt_Quit.Name = "butt_Quit"
        Me.butt_Quit.Size = New System.Drawing.Size(339, 44)
        Me.butt_Quit.TabIndex = 10
        Me.butt_Quit.Text = "退出"
        Me.butt_Quit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_WeiXinPay_ms
        '
        Me.butt_WeiXinPay_ms.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.butt_WeiXinPay_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_WeiXinPay_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_WeiXinPay_ms.ForeColor = System.Drawing.Color.Black
        Me.butt_WeiXinPay_ms.Location = New System.Drawing.Point(166, 105)
        Me.butt_WeiXinPay_ms.Name = "butt_WeiXinPay_ms"
        Me.butt_WeiXinPay_ms.Size = New System.Drawing.Size(129, 34)
        Me.butt_WeiXinPay_ms.TabIndex = 9
        Me.butt_WeiXinPay_ms.Text = "按[2]"
        Me.butt_WeiXinPay_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_alipay_ms
        '
        Me.butt_alipay_ms.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.butt_alipay_ms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_alipay_ms.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_alipay_ms.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.butt_alipay_ms.Location = New System.Drawing.Point(166, 66)
        Me.butt_alipay_ms.Name = "butt_alipay_ms"
        Me.butt_alipay_ms.Size = New System.Drawing.Size(129, 34)
        Me.butt_alipay_ms.TabIndex = 8
        Me.butt_alipay_ms.Text = "按[1]"
        Me.butt_alipay_ms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_WeiXinPay
        '
        Me.butt_WeiXinPay.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.butt_WeiXinPay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_WeiXinPay.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_WeiXinPay.ForeColor = System.Drawing.Color.Black
        Me.butt_WeiXinPay.Location = New System.Drawing.Point(320, 105)
        Me.butt_WeiXinPay.Name = "butt_WeiXinPay"
        Me.butt_WeiXinPay.Size = New System.Drawing.Size(337, 34)
        Me.butt_WeiXinPay.TabIndex = 7
        Me.butt_WeiXinPay.Text = "微信支付"
        Me.butt_WeiXinPay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'butt_AliPay
        '
        Me.butt_AliPay.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.butt_AliPay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_AliPay.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_AliPay.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.butt_AliPay.Location = New System.Drawing.Point(320, 66)
        Me.butt_AliPay.Name = "butt_AliPay"
        Me.butt_AliPay.Size = New System.Drawing.Size(337, 34)
        Me.butt_AliPay.TabIndex = 6
        Me.butt_AliPay.Text = "支付宝支付"
        Me.butt_AliPay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pic_Barcode1
        '
        Me.pic_Barcode1.BackColor = System.Drawing.Color.White
        Me.pic_Barcode1.Image = CType(resources.GetObject("pic_Barcode1.Image"), System.Drawing.Image)
        Me.pic_Barcode1.Location = New System.Drawing.Point(8, 76)
        Me.pic_Barcode1.Name = "pic_Barcode1"
        Me.pic_Barcode1.Size = New System.Drawing.Size(143, 229)
        Me.pic_Barcode1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pic_Barcode1.TabIndex = 5
        Me.pic_Barcode1.TabStop = False
        '
        'frm_Select3Pay
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.ClientSize = New System.Drawing.Size(681, 553)
        Me.ControlBox = False
        Me.Controls.Add(Me.p_All)
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frm_Select3Pay"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.p_Top.ResumeLayout(False)
        Me.p_Bottom.ResumeLayout(False)
        Me.p_All.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pic_Barcode1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents p_Top As System.Windows.Forms.Panel
    Friend WithEvents lab_Show As System.Windows.Forms.Label
    Friend WithEvents lab_Je As System.Windows.Forms.Label
    Friend WithEvents p_Bottom As System.Windows.Forms.Panel
    Friend WithEvents p_All As System.Windows.Forms.Panel
    Friend WithEvents pic_Barcode1 As System.Windows.Forms.PictureBox
    Friend WithEvents butt_WeiXinPay As System.Windows.Forms.Label
    Friend WithEvents butt_AliPay As System.Windows.Forms.Label
    Friend WithEvents butt_Quit_ms As System.Windows.Forms.Label
    Friend WithEvents butt_Quit As System.Windows.Forms.Label
    Friend WithEvents butt_WeiXinPay_ms As System.Windows.Forms.Label
    Friend WithEvents butt_alipay_ms As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents butt_wanjika As System.Windows.Forms.Label
    Friend WithEvents butt_wanjika_ms As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents butt_QQpay As System.Windows.Forms.Label
    Friend WithEvents butt_QQpayMs As System.Windows.Forms.Label
    Friend WithEvents butt_epay As System.Windows.Forms.Label
    Friend WithEvents butt_epay_ms As System.Windows.Forms.Label
    Friend WithEvents butt_baidupay As System.Windows.Forms.Label
    Friend WithEvents butt_baiduPay_ms As System.Windows.Forms.Label
    Friend WithEvents butt_YLPay As System.Windows.Forms.Label
    Friend WithEvents butt_YLpay_ms As System.Windows.Forms.Label
    Friend WithEvents butt_jdpay As System.Windows.Forms.Label
    Friend WithEvents butt_JDPAY_ms As System.Windows.Forms.Label
    Friend WithEvents lab_cmb_num As System.Windows.Forms.Label
    Friend WithEvents lab_Cmb As System.Windows.Forms.Label
End Class
