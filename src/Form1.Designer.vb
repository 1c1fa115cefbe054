Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lbl_escoge As System.Windows.Forms.Label
    Friend WithEvents lbl_titulo As System.Windows.Forms.Label
    Friend WithEvents op_qvga As System.Windows.Forms.RadioButton
    Friend WithEvents op_vga As System.Windows.Forms.RadioButton
    Friend WithEvents op_vga2 As System.Windows.Forms.RadioButton
    Friend WithEvents menu_desinstala As System.Windows.Forms.MenuItem
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents menu_acerca As System.Windows.Forms.MenuItem
    Friend WithEvents lbl_hoy As System.Windows.Forms.Label
    Friend WithEvents btn_aplicar As System.Windows.Forms.Button
    Friend WithEvents pnl_today As System.Windows.Forms.Panel
    Friend WithEvents op_hoy_qvga As System.Windows.Forms.RadioButton
    Friend WithEvents op_hoy_vga As System.Windows.Forms.RadioButton
    Friend WithEvents menu_general As System.Windows.Forms.MenuItem
    Friend WithEvents pnl_modo As System.Windows.Forms.Panel

    '
    ' El Diseñador de Windows Forms requiere el siguiente procedimiento
    ' Puede modificarse usando el Diseñador de Windows Forms. 
    ' No lo modifique con el editor de código.
    '
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.menu_general = New System.Windows.Forms.MenuItem()
        Me.btn_aplicar = New System.Windows.Forms.Button()
        Me.lbl_escoge = New System.Windows.Forms.Label()
        Me.lbl_titulo = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.op_qvga = New System.Windows.Forms.RadioButton()
        Me.op_vga = New System.Windows.Forms.RadioButton()
        Me.op_vga2 = New System.Windows.Forms.RadioButton()
        Me.pnl_modo = New System.Windows.Forms.Panel()
        Me.lbl_hoy = New System.Windows.Forms.Label()
        Me.pnl_today = New System.Windows.Forms.Panel()
        Me.op_hoy_vga = New System.Windows.Forms.RadioButton()
        Me.op_hoy_qvga = New System.Windows.Forms.RadioButton()
        Me.menu_desinstala = New System.Windows.Forms.MenuItem()
        Me.menu_acerca = New System.Windows.Forms.MenuItem()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.menu_general)
        Me.MainMenu1.MenuItems.Add(Me.menu_desinstala)
        Me.MainMenu1.MenuItems.Add(Me.menu_acerca)
        '
        'menu_general
        '
        Me.menu_general.Text = "Exit   "
        '
        'btn_aplicar
        '
        Me.btn_aplicar.Enabled = False
        Me.btn_aplicar.Location = New System.Drawing.Point(68, 160)
        Me.btn_aplicar.Size = New System.Drawing.Size(104, 24)
        Me.btn_aplicar.Text = "Apply changes"
        '
        'lbl_escoge
        '
        Me.lbl_escoge.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lbl_escoge.Location = New System.Drawing.Point(0, 64)
        Me.lbl_escoge.Size = New System.Drawing.Size(120, 16)
        Me.lbl_escoge.Text = "Select resolution:"
        '
        'lbl_titulo
        '
        Me.lbl_titulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold)
        Me.lbl_titulo.ForeColor = System.Drawing.Color.White
        Me.lbl_titulo.Location = New System.Drawing.Point(56, 16)
        Me.lbl_titulo.Size = New System.Drawing.Size(184, 40)
        Me.lbl_titulo.Text = "SE_VGA: Enable WM2003SE 'Real VGA'!"
        Me.lbl_titulo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox1.Size = New System.Drawing.Size(48, 48)
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Blue
        Me.Panel1.Controls.Add(Me.lbl_titulo)
        Me.Panel1.Size = New System.Drawing.Size(240, 64)
        '
        'op_qvga
        '
        Me.op_qvga.Location = New System.Drawing.Point(0, 32)
        Me.op_qvga.Size = New System.Drawing.Size(120, 16)
        Me.op_qvga.Text = "Standard QVGA "
        Me.op_qvga.Visible = False
        '
        'op_vga
        '
        Me.op_vga.Location = New System.Drawing.Point(0, 16)
        Me.op_vga.Size = New System.Drawing.Size(120, 16)
        Me.op_vga.Text = "Standard SE VGA"
        '
        'op_vga2
        '
        Me.op_vga2.Size = New System.Drawing.Size(120, 16)
        Me.op_vga2.Text = "Real VGA!"
        '
        'pnl_modo
        '
        Me.pnl_modo.Controls.Add(Me.op_vga2)
        Me.pnl_modo.Controls.Add(Me.op_qvga)
        Me.pnl_modo.Controls.Add(Me.op_vga)
        Me.pnl_modo.Location = New System.Drawing.Point(120, 64)
        Me.pnl_modo.Size = New System.Drawing.Size(120, 56)
        '
        'lbl_hoy
        '
        Me.lbl_hoy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lbl_hoy.Location = New System.Drawing.Point(0, 128)
        Me.lbl_hoy.Size = New System.Drawing.Size(120, 16)
        Me.lbl_hoy.Text = "Your today theme is:"
        '
        'pnl_today
        '
        Me.pnl_today.Controls.Add(Me.op_hoy_vga)
        Me.pnl_today.Controls.Add(Me.op_hoy_qvga)
        Me.pnl_today.Location = New System.Drawing.Point(120, 128)
        Me.pnl_today.Size = New System.Drawing.Size(120, 24)
        '
        'op_hoy_vga
        '
        Me.op_hoy_vga.Location = New System.Drawing.Point(64, 0)
        Me.op_hoy_vga.Size = New System.Drawing.Size(56, 16)
        Me.op_hoy_vga.Text = "VGA"
        '
        'op_hoy_qvga
        '
        Me.op_hoy_qvga.Size = New System.Drawing.Size(56, 16)
        Me.op_hoy_qvga.Text = "QVGA"
        '
        'menu_desinstala
        '
        Me.menu_desinstala.Text = "Prepare uninstal   "
        '
        'menu_acerca
        '
        Me.menu_acerca.Text = "About"
        '
        'Form1
        '
        Me.Controls.Add(Me.pnl_today)
        Me.Controls.Add(Me.pnl_modo)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btn_aplicar)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lbl_escoge)
        Me.Controls.Add(Me.lbl_hoy)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Text = "SE_VGA"

    End Sub

End Class
