<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfiguracfionContraseña
    Inherits MetroFramework.Forms.MetroForm

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    Friend WithEvents btn_Grabar As MetroFramework.Controls.MetroButton
    Friend WithEvents lbl_usuario As MetroFramework.Controls.MetroLabel
    Friend WithEvents Txtusu As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MetroPanel4 As MetroFramework.Controls.MetroPanel
    Friend WithEvents MetroTile1 As MetroFramework.Controls.MetroTile
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents MetroLabel2 As MetroFramework.Controls.MetroLabel
    Friend WithEvents txtPass As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MetroLabel3 As MetroFramework.Controls.MetroLabel
    Friend WithEvents txtpasssha256 As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MetroTextBox1 As MetroFramework.Controls.MetroTextBox
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfiguracfionContraseña))
        Me.btn_Grabar = New MetroFramework.Controls.MetroButton()
        Me.lbl_usuario = New MetroFramework.Controls.MetroLabel()
        Me.Txtusu = New MetroFramework.Controls.MetroTextBox()
        Me.MetroTile1 = New MetroFramework.Controls.MetroTile()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.MetroLabel2 = New MetroFramework.Controls.MetroLabel()
        Me.txtPass = New MetroFramework.Controls.MetroTextBox()
        Me.MetroLabel3 = New MetroFramework.Controls.MetroLabel()
        Me.txtpasssha256 = New MetroFramework.Controls.MetroTextBox()
        Me.MetroTextBox1 = New MetroFramework.Controls.MetroTextBox()
        Me.SuspendLayout()
        '
        'btn_Grabar
        '
        Me.btn_Grabar.Location = New System.Drawing.Point(5, 157)
        Me.btn_Grabar.Name = "btn_Grabar"
        Me.btn_Grabar.Size = New System.Drawing.Size(776, 38)
        Me.btn_Grabar.TabIndex = 20
        Me.btn_Grabar.Text = "Generar"
        Me.btn_Grabar.UseSelectable = True
        '
        'lbl_usuario
        '
        Me.lbl_usuario.AutoSize = True
        Me.lbl_usuario.Location = New System.Drawing.Point(27, 75)
        Me.lbl_usuario.Name = "lbl_usuario"
        Me.lbl_usuario.Size = New System.Drawing.Size(53, 19)
        Me.lbl_usuario.TabIndex = 18
        Me.lbl_usuario.Text = "Usuario"
        '
        'Txtusu
        '
        '
        '
        '
        Me.Txtusu.CustomButton.Image = Nothing
        Me.Txtusu.CustomButton.Location = New System.Drawing.Point(221, 1)
        Me.Txtusu.CustomButton.Name = ""
        Me.Txtusu.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.Txtusu.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.Txtusu.CustomButton.TabIndex = 1
        Me.Txtusu.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.Txtusu.CustomButton.UseSelectable = True
        Me.Txtusu.CustomButton.Visible = False
        Me.Txtusu.Lines = New String() {"TxtUsu"}
        Me.Txtusu.Location = New System.Drawing.Point(105, 75)
        Me.Txtusu.MaxLength = 32767
        Me.Txtusu.Name = "Txtusu"
        Me.Txtusu.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.Txtusu.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.Txtusu.SelectedText = ""
        Me.Txtusu.SelectionLength = 0
        Me.Txtusu.SelectionStart = 0
        Me.Txtusu.ShortcutsEnabled = True
        Me.Txtusu.Size = New System.Drawing.Size(243, 23)
        Me.Txtusu.TabIndex = 16
        Me.Txtusu.Text = "TxtUsu"
        Me.Txtusu.UseSelectable = True
        Me.Txtusu.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.Txtusu.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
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
        Me.MetroTile1.Text = "Generación de Usuario y Contraseñas"
        Me.MetroTile1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroTile1.TileImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroTile1.TileTextFontSize = MetroFramework.MetroTileTextSize.Tall
        Me.MetroTile1.TileTextFontWeight = MetroFramework.MetroTileTextWeight.Bold
        Me.MetroTile1.UseSelectable = True
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.Location = New System.Drawing.Point(354, 75)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(18, 19)
        Me.MetroLabel1.TabIndex = 21
        Me.MetroLabel1.Text = "="
        '
        'MetroLabel2
        '
        Me.MetroLabel2.AutoSize = True
        Me.MetroLabel2.Location = New System.Drawing.Point(27, 107)
        Me.MetroLabel2.Name = "MetroLabel2"
        Me.MetroLabel2.Size = New System.Drawing.Size(53, 19)
        Me.MetroLabel2.TabIndex = 23
        Me.MetroLabel2.Text = "Usuario"
        '
        'txtPass
        '
        '
        '
        '
        Me.txtPass.CustomButton.Image = Nothing
        Me.txtPass.CustomButton.Location = New System.Drawing.Point(221, 1)
        Me.txtPass.CustomButton.Name = ""
        Me.txtPass.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.txtPass.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.txtPass.CustomButton.TabIndex = 1
        Me.txtPass.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.txtPass.CustomButton.UseSelectable = True
        Me.txtPass.CustomButton.Visible = False
        Me.txtPass.Lines = New String() {"TxtPass"}
        Me.txtPass.Location = New System.Drawing.Point(105, 107)
        Me.txtPass.MaxLength = 32767
        Me.txtPass.Name = "txtPass"
        Me.txtPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPass.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtPass.SelectedText = ""
        Me.txtPass.SelectionLength = 0
        Me.txtPass.SelectionStart = 0
        Me.txtPass.ShortcutsEnabled = True
        Me.txtPass.Size = New System.Drawing.Size(243, 23)
        Me.txtPass.TabIndex = 24
        Me.txtPass.Text = "TxtPass"
        Me.txtPass.UseSelectable = True
        Me.txtPass.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.txtPass.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'MetroLabel3
        '
        Me.MetroLabel3.AutoSize = True
        Me.MetroLabel3.Location = New System.Drawing.Point(354, 107)
        Me.MetroLabel3.Name = "MetroLabel3"
        Me.MetroLabel3.Size = New System.Drawing.Size(18, 19)
        Me.MetroLabel3.TabIndex = 25
        Me.MetroLabel3.Text = "="
        '
        'txtpasssha256
        '
        '
        '
        '
        Me.txtpasssha256.CustomButton.Image = Nothing
        Me.txtpasssha256.CustomButton.Location = New System.Drawing.Point(381, 1)
        Me.txtpasssha256.CustomButton.Name = ""
        Me.txtpasssha256.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.txtpasssha256.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.txtpasssha256.CustomButton.TabIndex = 1
        Me.txtpasssha256.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.txtpasssha256.CustomButton.UseSelectable = True
        Me.txtpasssha256.CustomButton.Visible = False
        Me.txtpasssha256.Lines = New String() {"TxtPass"}
        Me.txtpasssha256.Location = New System.Drawing.Point(378, 107)
        Me.txtpasssha256.MaxLength = 32767
        Me.txtpasssha256.Name = "txtpasssha256"
        Me.txtpasssha256.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtpasssha256.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtpasssha256.SelectedText = ""
        Me.txtpasssha256.SelectionLength = 0
        Me.txtpasssha256.SelectionStart = 0
        Me.txtpasssha256.ShortcutsEnabled = True
        Me.txtpasssha256.Size = New System.Drawing.Size(403, 23)
        Me.txtpasssha256.TabIndex = 29
        Me.txtpasssha256.Text = "TxtPass"
        Me.txtpasssha256.UseSelectable = True
        Me.txtpasssha256.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.txtpasssha256.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'MetroTextBox1
        '
        '
        '
        '
        Me.MetroTextBox1.CustomButton.Image = Nothing
        Me.MetroTextBox1.CustomButton.Location = New System.Drawing.Point(381, 1)
        Me.MetroTextBox1.CustomButton.Name = ""
        Me.MetroTextBox1.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.MetroTextBox1.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.MetroTextBox1.CustomButton.TabIndex = 1
        Me.MetroTextBox1.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.MetroTextBox1.CustomButton.UseSelectable = True
        Me.MetroTextBox1.CustomButton.Visible = False
        Me.MetroTextBox1.Lines = New String() {"TxtPass"}
        Me.MetroTextBox1.Location = New System.Drawing.Point(378, 71)
        Me.MetroTextBox1.MaxLength = 32767
        Me.MetroTextBox1.Name = "MetroTextBox1"
        Me.MetroTextBox1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.MetroTextBox1.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.MetroTextBox1.SelectedText = ""
        Me.MetroTextBox1.SelectionLength = 0
        Me.MetroTextBox1.SelectionStart = 0
        Me.MetroTextBox1.ShortcutsEnabled = True
        Me.MetroTextBox1.Size = New System.Drawing.Size(403, 23)
        Me.MetroTextBox1.TabIndex = 30
        Me.MetroTextBox1.Text = "TxtPass"
        Me.MetroTextBox1.UseSelectable = True
        Me.MetroTextBox1.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.MetroTextBox1.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'ConfiguracfionContraseña
        '
        Me.ClientSize = New System.Drawing.Size(791, 204)
        Me.Controls.Add(Me.MetroTextBox1)
        Me.Controls.Add(Me.txtpasssha256)
        Me.Controls.Add(Me.MetroLabel3)
        Me.Controls.Add(Me.txtPass)
        Me.Controls.Add(Me.MetroLabel2)
        Me.Controls.Add(Me.MetroLabel1)
        Me.Controls.Add(Me.btn_Grabar)
        Me.Controls.Add(Me.MetroTile1)
        Me.Controls.Add(Me.lbl_usuario)
        Me.Controls.Add(Me.Txtusu)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ConfiguracfionContraseña"
        Me.Style = MetroFramework.MetroColorStyle.Green
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
