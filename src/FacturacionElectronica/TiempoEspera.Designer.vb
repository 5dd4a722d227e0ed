<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TiempoEspera
    Inherits MetroFramework.Forms.MetroForm

    Friend WithEvents btn_Grabar As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroTile1 As MetroFramework.Controls.MetroTile
    Friend WithEvents lbl_password As MetroFramework.Controls.MetroLabel
    Friend WithEvents lbl_usuario As MetroFramework.Controls.MetroLabel
    Friend WithEvents txt_envio_fac As MetroFramework.Controls.MetroTextBox
    Friend WithEvents txt_envios As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents Label2 As MetroFramework.Controls.MetroLabel
    Friend WithEvents Label3 As MetroFramework.Controls.MetroLabel
    Friend WithEvents MetroPanel4 As MetroFramework.Controls.MetroPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TiempoEspera))
        Me.btn_Grabar = New MetroFramework.Controls.MetroButton()
        Me.MetroTile1 = New MetroFramework.Controls.MetroTile()
        Me.lbl_password = New MetroFramework.Controls.MetroLabel()
        Me.lbl_usuario = New MetroFramework.Controls.MetroLabel()
        Me.txt_envio_fac = New MetroFramework.Controls.MetroTextBox()
        Me.txt_envios = New MetroFramework.Controls.MetroTextBox()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.Label2 = New MetroFramework.Controls.MetroLabel()
        Me.Label3 = New MetroFramework.Controls.MetroLabel()
        Me.SuspendLayout()
        '
        'btn_Grabar
        '
        Me.btn_Grabar.Location = New System.Drawing.Point(5, 178)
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
        Me.MetroTile1.Text = "Integrador de Facturación Eléctronica"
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
        Me.lbl_password.Size = New System.Drawing.Size(187, 19)
        Me.lbl_password.TabIndex = 19
        Me.lbl_password.Text = "Tiempo De Espera Por Factura"
        '
        'lbl_usuario
        '
        Me.lbl_usuario.AutoSize = True
        Me.lbl_usuario.Location = New System.Drawing.Point(27, 75)
        Me.lbl_usuario.Name = "lbl_usuario"
        Me.lbl_usuario.Size = New System.Drawing.Size(187, 19)
        Me.lbl_usuario.TabIndex = 18
        Me.lbl_usuario.Text = "Tiempo De Espera Para Envíos"
        '
        'txt_envio_fac
        '
        '
        '
        '
        Me.txt_envio_fac.CustomButton.Image = Nothing
        Me.txt_envio_fac.CustomButton.Location = New System.Drawing.Point(83, 1)
        Me.txt_envio_fac.CustomButton.Name = ""
        Me.txt_envio_fac.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.txt_envio_fac.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.txt_envio_fac.CustomButton.TabIndex = 1
        Me.txt_envio_fac.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.txt_envio_fac.CustomButton.UseSelectable = True
        Me.txt_envio_fac.CustomButton.Visible = False
        Me.txt_envio_fac.Lines = New String(-1) {}
        Me.txt_envio_fac.Location = New System.Drawing.Point(220, 109)
        Me.txt_envio_fac.MaxLength = 32767
        Me.txt_envio_fac.Name = "txt_envio_fac"
        Me.txt_envio_fac.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txt_envio_fac.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txt_envio_fac.SelectedText = ""
        Me.txt_envio_fac.SelectionLength = 0
        Me.txt_envio_fac.SelectionStart = 0
        Me.txt_envio_fac.ShortcutsEnabled = True
        Me.txt_envio_fac.Size = New System.Drawing.Size(105, 23)
        Me.txt_envio_fac.TabIndex = 17
        Me.txt_envio_fac.UseSelectable = True
        Me.txt_envio_fac.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.txt_envio_fac.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'txt_envios
        '
        '
        '
        '
        Me.txt_envios.CustomButton.Image = Nothing
        Me.txt_envios.CustomButton.Location = New System.Drawing.Point(83, 1)
        Me.txt_envios.CustomButton.Name = ""
        Me.txt_envios.CustomButton.Size = New System.Drawing.Size(21, 21)
        Me.txt_envios.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.txt_envios.CustomButton.TabIndex = 1
        Me.txt_envios.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.txt_envios.CustomButton.UseSelectable = True
        Me.txt_envios.CustomButton.Visible = False
        Me.txt_envios.Lines = New String() {"txt_user"}
        Me.txt_envios.Location = New System.Drawing.Point(220, 75)
        Me.txt_envios.MaxLength = 32767
        Me.txt_envios.Name = "txt_envios"
        Me.txt_envios.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txt_envios.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txt_envios.SelectedText = ""
        Me.txt_envios.SelectionLength = 0
        Me.txt_envios.SelectionStart = 0
        Me.txt_envios.ShortcutsEnabled = True
        Me.txt_envios.Size = New System.Drawing.Size(105, 23)
        Me.txt_envios.TabIndex = 16
        Me.txt_envios.Text = "txt_user"
        Me.txt_envios.UseSelectable = True
        Me.txt_envios.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.txt_envios.WaterMarkFont = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.Location = New System.Drawing.Point(54, 156)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(492, 19)
        Me.MetroLabel1.TabIndex = 23
        Me.MetroLabel1.Text = "Obs: Tener en cuenta: Para agregar el tiempo de Espera agregar en Mili Segundos"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(331, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 0)
        Me.Label2.TabIndex = 24
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(331, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(0, 0)
        Me.Label3.TabIndex = 25
        '
        'TiempoEspera
        '
        Me.ClientSize = New System.Drawing.Size(598, 228)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.MetroLabel1)
        Me.Controls.Add(Me.btn_Grabar)
        Me.Controls.Add(Me.MetroTile1)
        Me.Controls.Add(Me.lbl_password)
        Me.Controls.Add(Me.lbl_usuario)
        Me.Controls.Add(Me.txt_envio_fac)
        Me.Controls.Add(Me.txt_envios)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TiempoEspera"
        Me.Style = MetroFramework.MetroColorStyle.Green
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
