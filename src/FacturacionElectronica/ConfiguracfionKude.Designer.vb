<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfiguracfionKude
    Inherits MetroFramework.Forms.MetroForm

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfiguracfionKude))
        Me.btn_Grabar = New MetroFramework.Controls.MetroButton()
        Me.MetroTile1 = New MetroFramework.Controls.MetroTile()
        Me.lbl_password = New MetroFramework.Controls.MetroLabel()
        Me.lbl_usuario = New MetroFramework.Controls.MetroLabel()
        Me.TxtKudeNCE = New MetroFramework.Controls.MetroTextBox()
        Me.TxtKudeFac = New MetroFramework.Controls.MetroTextBox()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.TxtKudeREM = New MetroFramework.Controls.MetroTextBox()
        Me.MetroLabel2 = New MetroFramework.Controls.MetroLabel()
        Me.TxtKudeAFE = New MetroFramework.Controls.MetroTextBox()
        Me.MetroLabel3 = New MetroFramework.Controls.MetroLabel()
        Me.SuspendLayout()
        '
        'btn_Grabar
        '
        Me.btn_Grabar.Location = New System.Drawing.Point(5, 239)
        Me.btn_Grabar.Name = "btn_Grabar"
        Me.btn_Grabar.Size = New System.Drawing.Size(587, 38)
        Me.btn_Grabar.TabIndex = 20
        Me.btn_Grabar.Text = "Guardar"
        Me.btn_Grabar.UseSelectable = True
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
        Me.MetroTile1.Text = "KuDe de Facturación Eléctronica"
        Me.MetroTile1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroTile1.TileImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroTile1.TileTextFontSize = MetroFramework.MetroTileTextSize.Tall
        Me.MetroTile1.TileTextFontWeight = MetroFramework.MetroTileTextWeight.Bold
        Me.MetroTile1.UseSelectable = True
        '
        'lbl_password
        '
        Me.lbl_password.AutoSize = True
        Me.lbl_password.Location = New System.Drawing.Point(27, 109)
        Me.lbl_password.Name = "lbl_password"
        Me.lbl_password.Size = New System.Drawing.Size(186, 19)
        Me.lbl_password.TabIndex = 19
        Me.lbl_password.Text = "Kude Nota Crédito Electrónica"
        '
        'lbl_usuario
        '
        Me.lbl_usuario.AutoSize = True
        Me.lbl_usuario.Location = New System.Drawing.Point(27, 75)
        Me.lbl_usuario.Name = "lbl_usuario"
        Me.lbl_usuario.Size = New System.Drawing.Size(151, 19)
        Me.lbl_usuario.TabIndex = 18
        Me.lbl_usuario.Text = "Kude Factura Electrónica"
        '
        'TxtKudeNCE
        '
        '
        '
        '
        Me.TxtKudeNCE.CustomButton.Image = Nothing
        Me.TxtKudeNCE.CustomButton.Location = New System.Drawing.Point(160, 1)
        Me.TxtKudeNCE.CustomButton.Name = ""
        Me.TxtKudeNCE.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.TxtKudeNCE.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.TxtKudeNCE.CustomButton.TabIndex = 1
        Me.TxtKudeNCE.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.TxtKudeNCE.CustomButton.UseSelectable = True
        Me.TxtKudeNCE.CustomButton.Visible = False
        Me.TxtKudeNCE.Lines = New String() {"TxtKudeNCE"}
        Me.TxtKudeNCE.Location = New System.Drawing.Point(230, 109)
        Me.TxtKudeNCE.MaxLength = 32767
        Me.TxtKudeNCE.Name = "TxtKudeNCE"
        Me.TxtKudeNCE.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.TxtKudeNCE.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.TxtKudeNCE.SelectedText = ""
        Me.TxtKudeNCE.SelectionLength = 0
        Me.TxtKudeNCE.SelectionStart = 0
        Me.TxtKudeNCE.ShortcutsEnabled = True
        Me.TxtKudeNCE.Size = New System.Drawing.Size(182, 23)
        Me.TxtKudeNCE.TabIndex = 17
        Me.TxtKudeNCE.Text = "TxtKudeNCE"
        Me.TxtKudeNCE.UseSelectable = True
        Me.TxtKudeNCE.WaterMarkColor = System.Drawing.Color.FromArgb(109, 109, 109)
        Me.TxtKudeNCE.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'TxtKudeFac
        '
        '
        '
        '
        Me.TxtKudeFac.CustomButton.Image = Nothing
        Me.TxtKudeFac.CustomButton.Location = New System.Drawing.Point(160, 1)
        Me.TxtKudeFac.CustomButton.Name = ""
        Me.TxtKudeFac.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.TxtKudeFac.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.TxtKudeFac.CustomButton.TabIndex = 1
        Me.TxtKudeFac.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.TxtKudeFac.CustomButton.UseSelectable = True
        Me.TxtKudeFac.CustomButton.Visible = False
        Me.TxtKudeFac.Lines = New String() {"TxtKudeFac"}
        Me.TxtKudeFac.Location = New System.Drawing.Point(230, 75)
        Me.TxtKudeFac.MaxLength = 32767
        Me.TxtKudeFac.Name = "TxtKudeFac"
        Me.TxtKudeFac.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.TxtKudeFac.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.TxtKudeFac.SelectedText = ""
        Me.TxtKudeFac.SelectionLength = 0
        Me.TxtKudeFac.SelectionStart = 0
        Me.TxtKudeFac.ShortcutsEnabled = True
        Me.TxtKudeFac.Size = New System.Drawing.Size(182, 23)
        Me.TxtKudeFac.TabIndex = 16
        Me.TxtKudeFac.Text = "TxtKudeFac"
        Me.TxtKudeFac.UseSelectable = True
        Me.TxtKudeFac.WaterMarkColor = System.Drawing.Color.FromArgb(109, 109, 109)
        Me.TxtKudeFac.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.Location = New System.Drawing.Point(27, 140)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(195, 19)
        Me.MetroLabel1.TabIndex = 22
        Me.MetroLabel1.Text = "Kude Nota Remisión Electrónica"
        '
        'TxtKudeREM
        '
        '
        '
        '
        Me.TxtKudeREM.CustomButton.Image = Nothing
        Me.TxtKudeREM.CustomButton.Location = New System.Drawing.Point(160, 1)
        Me.TxtKudeREM.CustomButton.Name = ""
        Me.TxtKudeREM.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.TxtKudeREM.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.TxtKudeREM.CustomButton.TabIndex = 1
        Me.TxtKudeREM.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.TxtKudeREM.CustomButton.UseSelectable = True
        Me.TxtKudeREM.CustomButton.Visible = False
        Me.TxtKudeREM.Lines = New String() {"TxtKudeREM"}
        Me.TxtKudeREM.Location = New System.Drawing.Point(230, 140)
        Me.TxtKudeREM.MaxLength = 32767
        Me.TxtKudeREM.Name = "TxtKudeREM"
        Me.TxtKudeREM.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.TxtKudeREM.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.TxtKudeREM.SelectedText = ""
        Me.TxtKudeREM.SelectionLength = 0
        Me.TxtKudeREM.SelectionStart = 0
        Me.TxtKudeREM.ShortcutsEnabled = True
        Me.TxtKudeREM.Size = New System.Drawing.Size(182, 23)
        Me.TxtKudeREM.TabIndex = 21
        Me.TxtKudeREM.Text = "TxtKudeREM"
        Me.TxtKudeREM.UseSelectable = True
        Me.TxtKudeREM.WaterMarkColor = System.Drawing.Color.FromArgb(109, 109, 109)
        Me.TxtKudeREM.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'MetroLabel2
        '
        Me.MetroLabel2.AutoSize = True
        Me.MetroLabel2.Location = New System.Drawing.Point(27, 171)
        Me.MetroLabel2.Name = "MetroLabel2"
        Me.MetroLabel2.Size = New System.Drawing.Size(183, 19)
        Me.MetroLabel2.TabIndex = 24
        Me.MetroLabel2.Text = "Kude Auto Factura Electrónica"
        '
        'TxtKudeAFE
        '
        '
        '
        '
        Me.TxtKudeAFE.CustomButton.Image = Nothing
        Me.TxtKudeAFE.CustomButton.Location = New System.Drawing.Point(160, 1)
        Me.TxtKudeAFE.CustomButton.Name = ""
        Me.TxtKudeAFE.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.TxtKudeAFE.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.TxtKudeAFE.CustomButton.TabIndex = 1
        Me.TxtKudeAFE.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.TxtKudeAFE.CustomButton.UseSelectable = True
        Me.TxtKudeAFE.CustomButton.Visible = False
        Me.TxtKudeAFE.Lines = New String() {"TxtKudeAFE"}
        Me.TxtKudeAFE.Location = New System.Drawing.Point(230, 171)
        Me.TxtKudeAFE.MaxLength = 32767
        Me.TxtKudeAFE.Name = "TxtKudeAFE"
        Me.TxtKudeAFE.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.TxtKudeAFE.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.TxtKudeAFE.SelectedText = ""
        Me.TxtKudeAFE.SelectionLength = 0
        Me.TxtKudeAFE.SelectionStart = 0
        Me.TxtKudeAFE.ShortcutsEnabled = True
        Me.TxtKudeAFE.Size = New System.Drawing.Size(182, 23)
        Me.TxtKudeAFE.TabIndex = 23
        Me.TxtKudeAFE.Text = "TxtKudeAFE"
        Me.TxtKudeAFE.UseSelectable = True
        Me.TxtKudeAFE.WaterMarkColor = System.Drawing.Color.FromArgb(109, 109, 109)
        Me.TxtKudeAFE.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'MetroLabel3
        '
        Me.MetroLabel3.AutoSize = True
        Me.MetroLabel3.Location = New System.Drawing.Point(55, 217)
        Me.MetroLabel3.Name = "MetroLabel3"
        Me.MetroLabel3.Size = New System.Drawing.Size(442, 19)
        Me.MetroLabel3.TabIndex = 25
        Me.MetroLabel3.Text = "Obs: Los Formatos Kudes Cargados Solo Se Guarda En El EQUIPO LOCAL"
        '
        'ConfiguracfionKude
        '
        Me.ClientSize = New System.Drawing.Size(598, 282)
        Me.Controls.Add(Me.MetroLabel3)
        Me.Controls.Add(Me.MetroLabel2)
        Me.Controls.Add(Me.TxtKudeAFE)
        Me.Controls.Add(Me.MetroLabel1)
        Me.Controls.Add(Me.TxtKudeREM)
        Me.Controls.Add(Me.btn_Grabar)
        Me.Controls.Add(Me.MetroTile1)
        Me.Controls.Add(Me.lbl_password)
        Me.Controls.Add(Me.lbl_usuario)
        Me.Controls.Add(Me.TxtKudeNCE)
        Me.Controls.Add(Me.TxtKudeFac)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ConfiguracfionKude"
        Me.Style = MetroFramework.MetroColorStyle.Green
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btn_Grabar As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroTile1 As MetroFramework.Controls.MetroTile
    Friend WithEvents lbl_password As MetroFramework.Controls.MetroLabel
    Friend WithEvents lbl_usuario As MetroFramework.Controls.MetroLabel
    Friend WithEvents TxtKudeNCE As MetroFramework.Controls.MetroTextBox
    Friend WithEvents TxtKudeFac As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents TxtKudeREM As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MetroLabel2 As MetroFramework.Controls.MetroLabel
    Friend WithEvents TxtKudeAFE As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MetroLabel3 As MetroFramework.Controls.MetroLabel
    Friend WithEvents MetroPanel4 As MetroFramework.Controls.MetroPanel
End Class
