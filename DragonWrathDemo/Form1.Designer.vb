Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents PicPause As System.Windows.Forms.PictureBox
    Friend WithEvents PnlPause As System.Windows.Forms.Panel
    Friend WithEvents PicYes As System.Windows.Forms.PictureBox
    Friend WithEvents PicNo As System.Windows.Forms.PictureBox
    Friend WithEvents pnlHud As System.Windows.Forms.Panel
    Friend WithEvents lblLives As System.Windows.Forms.Label
    Friend WithEvents PicHUD As System.Windows.Forms.PictureBox
    Friend WithEvents lblScore As System.Windows.Forms.Label
    Friend WithEvents lblHealth As System.Windows.Forms.Label
    Friend WithEvents SliderSfx As System.Windows.Forms.TrackBar
    Friend WithEvents SliderMusic As System.Windows.Forms.TrackBar
    Friend WithEvents chkSFX As System.Windows.Forms.CheckBox
    Friend WithEvents chkMusic As System.Windows.Forms.CheckBox
    Friend WithEvents PnlGameOver As System.Windows.Forms.Panel
    Friend WithEvents PicGameOver As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.PnlPause = New System.Windows.Forms.Panel
        Me.PicNo = New System.Windows.Forms.PictureBox
        Me.PicYes = New System.Windows.Forms.PictureBox
        Me.PicPause = New System.Windows.Forms.PictureBox
        Me.pnlHud = New System.Windows.Forms.Panel
        Me.lblLives = New System.Windows.Forms.Label
        Me.lblHealth = New System.Windows.Forms.Label
        Me.lblScore = New System.Windows.Forms.Label
        Me.PicHUD = New System.Windows.Forms.PictureBox
        Me.SliderSfx = New System.Windows.Forms.TrackBar
        Me.SliderMusic = New System.Windows.Forms.TrackBar
        Me.chkSFX = New System.Windows.Forms.CheckBox
        Me.chkMusic = New System.Windows.Forms.CheckBox
        Me.PnlGameOver = New System.Windows.Forms.Panel
        Me.PicGameOver = New System.Windows.Forms.PictureBox
        '
        'PnlPause
        '
        Me.PnlPause.Controls.Add(Me.PicNo)
        Me.PnlPause.Controls.Add(Me.PicYes)
        Me.PnlPause.Controls.Add(Me.PicPause)
        Me.PnlPause.Location = New System.Drawing.Point(52, 84)
        Me.PnlPause.Size = New System.Drawing.Size(128, 66)
        Me.PnlPause.Visible = False
        '
        'PicNo
        '
        Me.PicNo.Image = CType(resources.GetObject("PicNo.Image"), System.Drawing.Image)
        Me.PicNo.Location = New System.Drawing.Point(72, 40)
        Me.PicNo.Size = New System.Drawing.Size(26, 15)
        '
        'PicYes
        '
        Me.PicYes.Image = CType(resources.GetObject("PicYes.Image"), System.Drawing.Image)
        Me.PicYes.Location = New System.Drawing.Point(28, 40)
        Me.PicYes.Size = New System.Drawing.Size(26, 15)
        '
        'PicPause
        '
        Me.PicPause.Image = CType(resources.GetObject("PicPause.Image"), System.Drawing.Image)
        Me.PicPause.Size = New System.Drawing.Size(128, 66)
        '
        'pnlHud
        '
        Me.pnlHud.Controls.Add(Me.lblLives)
        Me.pnlHud.Controls.Add(Me.lblHealth)
        Me.pnlHud.Controls.Add(Me.lblScore)
        Me.pnlHud.Controls.Add(Me.PicHUD)
        Me.pnlHud.Location = New System.Drawing.Point(0, 280)
        Me.pnlHud.Size = New System.Drawing.Size(240, 40)
        Me.pnlHud.Visible = False
        '
        'lblLives
        '
        Me.lblLives.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblLives.ForeColor = System.Drawing.Color.Maroon
        Me.lblLives.Location = New System.Drawing.Point(45, 12)
        Me.lblLives.Size = New System.Drawing.Size(27, 17)
        Me.lblLives.Text = "x3"
        '
        'lblHealth
        '
        Me.lblHealth.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblHealth.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblHealth.Location = New System.Drawing.Point(144, 12)
        Me.lblHealth.Size = New System.Drawing.Size(48, 16)
        Me.lblHealth.Text = "100%"
        Me.lblHealth.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblScore
        '
        Me.lblScore.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold)
        Me.lblScore.ForeColor = System.Drawing.Color.Firebrick
        Me.lblScore.Location = New System.Drawing.Point(72, 12)
        Me.lblScore.Size = New System.Drawing.Size(80, 19)
        Me.lblScore.Text = "0"
        Me.lblScore.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'PicHUD
        '
        Me.PicHUD.Image = CType(resources.GetObject("PicHUD.Image"), System.Drawing.Image)
        Me.PicHUD.Size = New System.Drawing.Size(240, 40)
        '
        'SliderSfx
        '
        Me.SliderSfx.AutoSize = False
        Me.SliderSfx.LargeChange = 10
        Me.SliderSfx.Location = New System.Drawing.Point(74, 172)
        Me.SliderSfx.Maximum = 64
        Me.SliderSfx.Size = New System.Drawing.Size(92, 42)
        Me.SliderSfx.SmallChange = 3
        Me.SliderSfx.TickFrequency = 3
        Me.SliderSfx.Value = 5
        Me.SliderSfx.Visible = False
        '
        'SliderMusic
        '
        Me.SliderMusic.AutoSize = False
        Me.SliderMusic.LargeChange = 10
        Me.SliderMusic.Location = New System.Drawing.Point(74, 224)
        Me.SliderMusic.Maximum = 64
        Me.SliderMusic.Size = New System.Drawing.Size(92, 42)
        Me.SliderMusic.SmallChange = 3
        Me.SliderMusic.TickFrequency = 3
        Me.SliderMusic.Value = 5
        Me.SliderMusic.Visible = False
        '
        'chkSFX
        '
        Me.chkSFX.Location = New System.Drawing.Point(160, 88)
        Me.chkSFX.Size = New System.Drawing.Size(12, 12)
        Me.chkSFX.Visible = False
        '
        'chkMusic
        '
        Me.chkMusic.Location = New System.Drawing.Point(160, 124)
        Me.chkMusic.Size = New System.Drawing.Size(12, 12)
        Me.chkMusic.Visible = False
        '
        'PnlGameOver
        '
        Me.PnlGameOver.Controls.Add(Me.PicGameOver)
        Me.PnlGameOver.Location = New System.Drawing.Point(0, 40)
        Me.PnlGameOver.Size = New System.Drawing.Size(240, 148)
        Me.PnlGameOver.Visible = False
        '
        'PicGameOver
        '
        Me.PicGameOver.Image = CType(resources.GetObject("PicGameOver.Image"), System.Drawing.Image)
        Me.PicGameOver.Size = New System.Drawing.Size(240, 148)
        '
        'Form1
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.ControlBox = False
        Me.Controls.Add(Me.PnlGameOver)
        Me.Controls.Add(Me.chkMusic)
        Me.Controls.Add(Me.chkSFX)
        Me.Controls.Add(Me.SliderMusic)
        Me.Controls.Add(Me.SliderSfx)
        Me.Controls.Add(Me.pnlHud)
        Me.Controls.Add(Me.PnlPause)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Form1"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized

    End Sub

End Class
