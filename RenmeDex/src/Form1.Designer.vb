Partial Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents tbIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents btConnect As System.Windows.Forms.Button
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents txDebug As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents MenuImage As System.Windows.Forms.MenuItem
    Friend WithEvents MenuColorMode As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution As System.Windows.Forms.MenuItem
    Friend WithEvents MenuColorModeColor As System.Windows.Forms.MenuItem
    Friend WithEvents MenuColorModeGrayscale As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution64 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution16 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolutionFull As System.Windows.Forms.MenuItem
    Friend WithEvents btClear As System.Windows.Forms.Button
    Friend WithEvents cmbSystems As System.Windows.Forms.ComboBox
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuImage = New System.Windows.Forms.MenuItem
        Me.MenuColorMode = New System.Windows.Forms.MenuItem
        Me.MenuColorModeColor = New System.Windows.Forms.MenuItem
        Me.MenuColorModeGrayscale = New System.Windows.Forms.MenuItem
        Me.MenuResolution = New System.Windows.Forms.MenuItem
        Me.MenuResolution64 = New System.Windows.Forms.MenuItem
        Me.MenuResolution16 = New System.Windows.Forms.MenuItem
        Me.MenuResolution4 = New System.Windows.Forms.MenuItem
        Me.MenuResolutionFull = New System.Windows.Forms.MenuItem
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.tbIPAddress = New System.Windows.Forms.TextBox
        Me.btConnect = New System.Windows.Forms.Button
        Me.txDebug = New System.Windows.Forms.TextBox
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.btClear = New System.Windows.Forms.Button
        Me.cmbSystems = New System.Windows.Forms.ComboBox
        Me.cmdBrowse = New System.Windows.Forms.Button
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuImage)
        '
        'MenuImage
        '
        Me.MenuImage.MenuItems.Add(Me.MenuColorMode)
        Me.MenuImage.MenuItems.Add(Me.MenuResolution)
        Me.MenuImage.Text = "Image"
        '
        'MenuColorMode
        '
        Me.MenuColorMode.MenuItems.Add(Me.MenuColorModeColor)
        Me.MenuColorMode.MenuItems.Add(Me.MenuColorModeGrayscale)
        Me.MenuColorMode.Text = "ColorMode"
        '
        'MenuColorModeColor
        '
        Me.MenuColorModeColor.Text = "Color"
        '
        'MenuColorModeGrayscale
        '
        Me.MenuColorModeGrayscale.Text = "Grayscale"
        '
        'MenuResolution
        '
        Me.MenuResolution.MenuItems.Add(Me.MenuResolution64)
        Me.MenuResolution.MenuItems.Add(Me.MenuResolution16)
        Me.MenuResolution.MenuItems.Add(Me.MenuResolution4)
        Me.MenuResolution.MenuItems.Add(Me.MenuResolutionFull)
        Me.MenuResolution.Text = "Resolution"
        '
        'MenuResolution64
        '
        Me.MenuResolution64.Text = "Sixtyfourth"
        '
        'MenuResolution16
        '
        Me.MenuResolution16.Text = "Sixteenth"
        '
        'MenuResolution4
        '
        Me.MenuResolution4.Text = "Quarter"
        '
        'MenuResolutionFull
        '
        Me.MenuResolutionFull.Text = "Full"
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(0, 96)
        Me.PictureBox1.Size = New System.Drawing.Size(160, 120)
        '
        'tbIPAddress
        '
        Me.tbIPAddress.Location = New System.Drawing.Point(0, 72)
        Me.tbIPAddress.Size = New System.Drawing.Size(160, 22)
        Me.tbIPAddress.Text = "192.168.0.14"
        '
        'btConnect
        '
        Me.btConnect.Location = New System.Drawing.Point(160, 96)
        Me.btConnect.Size = New System.Drawing.Size(72, 24)
        Me.btConnect.Text = "Connect"
        '
        'txDebug
        '
        Me.txDebug.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.txDebug.Location = New System.Drawing.Point(0, 200)
        Me.txDebug.Multiline = True
        Me.txDebug.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txDebug.Size = New System.Drawing.Size(240, 72)
        Me.txDebug.Text = ""
        Me.txDebug.Visible = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Size = New System.Drawing.Size(240, 48)
        '
        'btClear
        '
        Me.btClear.Location = New System.Drawing.Point(160, 160)
        Me.btClear.Size = New System.Drawing.Size(80, 32)
        Me.btClear.Text = "Clear"
        Me.btClear.Visible = False
        '
        'cmbSystems
        '
        Me.cmbSystems.Location = New System.Drawing.Point(0, 72)
        Me.cmbSystems.Size = New System.Drawing.Size(160, 22)
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(160, 72)
        Me.cmdBrowse.Size = New System.Drawing.Size(72, 24)
        Me.cmdBrowse.Text = "Browse"
        '
        'Form1
        '
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.cmbSystems)
        Me.Controls.Add(Me.btClear)
        Me.Controls.Add(Me.txDebug)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.btConnect)
        Me.Controls.Add(Me.tbIPAddress)
        Me.Controls.Add(Me.PictureBox1)
        Me.Menu = Me.MainMenu1
        Me.Text = "OBVODEX Wireless"

    End Sub

#End Region

End Class
