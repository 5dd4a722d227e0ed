<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Acceso
    Inherits MetroFramework.Forms.MetroForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Acceso))
        Me.btn_Ingreso = New MetroFramework.Controls.MetroButton()
        Me.lbl_password = New MetroFramework.Controls.MetroLabel()
        Me.lbl_usuario = New MetroFramework.Controls.MetroLabel()
        Me.txt_pass = New MetroFramework.Controls.MetroTextBox()
        Me.txt_user = New MetroFramework.Controls.MetroTextBox()
        Me.btn_Cancelar = New MetroFramework.Controls.MetroButton()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.MetroTile1 = New MetroFramework.Controls.MetroTile()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.cbNombreEmpresa = New MetroFramework.Controls.MetroComboBox()
        Me.MetroLabel2 = New MetroFramework.Controls.MetroLabel()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btn_Ingreso
        '
        Me.btn_Ingreso.Location = New System.Drawing.Point(119, 193)
        Me.btn_Ingreso.Name = "btn_Ingreso"
        Me.btn_Ingreso.Size = New System.Drawing.Size(123, 38)
        Me.btn_Ingreso.TabIndex = 20
        Me.btn_Ingreso.Text = "Ingreso"
        Me.btn_Ingreso.UseSelectable = True
        '
        'lbl_password
        '
        Me.lbl_password.AutoSize = True
        Me.lbl_password.Location = New System.Drawing.Point(27, 137)
        Me.lbl_password.Name = "lbl_password"
        Me.lbl_password.Size = New System.Drawing.Size(63, 19)
        Me.lbl_password.TabIndex = 19
        Me.lbl_password.Text = "Password"
        '
        'lbl_usuario
        '
        Me.lbl_usuario.AutoSize = True
        Me.lbl_usuario.Location = New System.Drawing.Point(27, 103)
        Me.lbl_usuario.Name = "lbl_usuario"
        Me.lbl_usuario.Size = New System.Drawing.Size(53, 19)
        Me.lbl_usuario.TabIndex = 18
        Me.lbl_usuario.Text = "Usuario"
        '
        'txt_pass
        '
        '
        '
        '
        Me.txt_pass.CustomButton.Image = Nothing
        Me.txt_pass.CustomButton.Location = New System.Drawing.Point(305, 1)
        Me.txt_pass.CustomButton.Name = ""
        Me.txt_pass.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.txt_pass.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.txt_pass.CustomButton.TabIndex = 1
        Me.txt_pass.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.txt_pass.CustomButton.UseSelectable = True
        Me.txt_pass.CustomButton.Visible = False
        Me.txt_pass.Lines = New String() {"********"}
        Me.txt_pass.Location = New System.Drawing.Point(99, 137)
        Me.txt_pass.MaxLength = 32767
        Me.txt_pass.Name = "txt_pass"
        Me.txt_pass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txt_pass.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txt_pass.SelectedText = ""
        Me.txt_pass.SelectionLength = 0
        Me.txt_pass.SelectionStart = 0
        Me.txt_pass.ShortcutsEnabled = True
        Me.txt_pass.Size = New System.Drawing.Size(327, 23)
        Me.txt_pass.TabIndex = 17
        Me.txt_pass.Text = "********"
        Me.txt_pass.UseSelectable = True
        Me.txt_pass.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.txt_pass.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'txt_user
        '
        Me.txt_user.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        '
        '
        '
        Me.txt_user.CustomButton.Image = Nothing
        Me.txt_user.CustomButton.Location = New System.Drawing.Point(305, 1)
        Me.txt_user.CustomButton.Name = ""
        Me.txt_user.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.txt_user.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.txt_user.CustomButton.TabIndex = 1
        Me.txt_user.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.txt_user.CustomButton.UseSelectable = True
        Me.txt_user.CustomButton.Visible = False
        Me.txt_user.Lines = New String() {"TXT_USER"}
        Me.txt_user.Location = New System.Drawing.Point(99, 103)
        Me.txt_user.MaxLength = 32767
        Me.txt_user.Name = "txt_user"
        Me.txt_user.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txt_user.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txt_user.SelectedText = ""
        Me.txt_user.SelectionLength = 0
        Me.txt_user.SelectionStart = 0
        Me.txt_user.ShortcutsEnabled = True
        Me.txt_user.Size = New System.Drawing.Size(327, 23)
        Me.txt_user.TabIndex = 16
        Me.txt_user.Text = "TXT_USER"
        Me.txt_user.UseSelectable = True
        Me.txt_user.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.txt_user.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'btn_Cancelar
        '
        Me.btn_Cancelar.Location = New System.Drawing.Point(284, 193)
        Me.btn_Cancelar.Name = "btn_Cancelar"
        Me.btn_Cancelar.Size = New System.Drawing.Size(121, 38)
        Me.btn_Cancelar.TabIndex = 21
        Me.btn_Cancelar.Text = "Cancelar"
        Me.btn_Cancelar.UseSelectable = True
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.Location = New System.Drawing.Point(0, 0)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(100, 23)
        Me.MetroLabel1.TabIndex = 0
        '
        'MetroTile1
        '
        Me.MetroTile1.ActiveControl = Nothing
        Me.MetroTile1.AutoSize = True
        Me.MetroTile1.Location = New System.Drawing.Point(5, 14)
        Me.MetroTile1.Name = "MetroTile1"
        Me.MetroTile1.Size = New System.Drawing.Size(343, 45)
        Me.MetroTile1.Style = MetroFramework.MetroColorStyle.Green
        Me.MetroTile1.TabIndex = 15
        Me.MetroTile1.Text = "Integrador de Facturación Eléctronica"
        Me.MetroTile1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroTile1.TileImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroTile1.TileTextFontSize = MetroFramework.MetroTileTextSize.Tall
        Me.MetroTile1.TileTextFontWeight = MetroFramework.MetroTileTextWeight.Bold
        Me.MetroTile1.UseSelectable = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.MOLINOS_LOGO
        Me.PictureBox1.Location = New System.Drawing.Point(305, 65)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(160, 76)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 22
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'cbNombreEmpresa
        '
        Me.cbNombreEmpresa.FormattingEnabled = True
        Me.cbNombreEmpresa.ItemHeight = 23
        Me.cbNombreEmpresa.Location = New System.Drawing.Point(99, 66)
        Me.cbNombreEmpresa.Name = "cbNombreEmpresa"
        Me.cbNombreEmpresa.Size = New System.Drawing.Size(327, 29)
        Me.cbNombreEmpresa.TabIndex = 23
        Me.cbNombreEmpresa.UseSelectable = True
        '
        'MetroLabel2
        '
        Me.MetroLabel2.AutoSize = True
        Me.MetroLabel2.Location = New System.Drawing.Point(23, 70)
        Me.MetroLabel2.Name = "MetroLabel2"
        Me.MetroLabel2.Size = New System.Drawing.Size(60, 19)
        Me.MetroLabel2.TabIndex = 24
        Me.MetroLabel2.Text = "Empresa"
        '
        'Acceso
        '
        Me.ClientSize = New System.Drawing.Size(476, 252)
        Me.Controls.Add(Me.MetroLabel2)
        Me.Controls.Add(Me.cbNombreEmpresa)
        Me.Controls.Add(Me.btn_Cancelar)
        Me.Controls.Add(Me.MetroTile1)
        Me.Controls.Add(Me.btn_Ingreso)
        Me.Controls.Add(Me.lbl_password)
        Me.Controls.Add(Me.lbl_usuario)
        Me.Controls.Add(Me.txt_pass)
        Me.Controls.Add(Me.txt_user)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Acceso"
        Me.Style = MetroFramework.MetroColorStyle.Green
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btn_Ingreso As MetroFramework.Controls.MetroButton
    Friend WithEvents lbl_password As MetroFramework.Controls.MetroLabel
    Friend WithEvents lbl_usuario As MetroFramework.Controls.MetroLabel
    Friend WithEvents txt_pass As MetroFramework.Controls.MetroTextBox
    Friend WithEvents txt_user As MetroFramework.Controls.MetroTextBox
    Friend WithEvents btn_Cancelar As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents MetroTile1 As MetroFramework.Controls.MetroTile
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents cbNombreEmpresa As MetroFramework.Controls.MetroComboBox
    Friend WithEvents MetroLabel2 As MetroFramework.Controls.MetroLabel
    Friend WithEvents MetroPanel4 As MetroFramework.Controls.MetroPanel
End Class
