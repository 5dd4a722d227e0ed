<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MdiIntegrador
    Inherits MetroFramework.Forms.MetroForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MdiIntegrador))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.MetroLink4 = New MetroFramework.Controls.MetroLink()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.MetroButton3 = New MetroFramework.Controls.MetroButton()
        Me.MetroButton2 = New MetroFramework.Controls.MetroButton()
        Me.MetroButton1 = New MetroFramework.Controls.MetroButton()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblpendientesrespuestahoy = New System.Windows.Forms.Label()
        Me.lblpendientesenviohoy = New System.Windows.Forms.Label()
        Me.lblrechazadoshoy = New System.Windows.Forms.Label()
        Me.lblaprobadoshoy = New System.Windows.Forms.Label()
        Me.lblenviadoshoy = New System.Windows.Forms.Label()
        Me.lblfechahoy = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.SistemaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfiguracionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TiempoDeEsperaParaEnvíosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfiguraciónKudeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CambioDeContraseñaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IntegradorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IniciarProcesoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RegistrosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PendientesDeEnvíoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PendientesDeRespuestaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AyudaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ManualesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IntegradorToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.FacturaciónElectronicaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TimerActualizaEstadistica = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.MetroLabel1)
        Me.Panel1.Controls.Add(Me.MetroLink4)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.MetroButton3)
        Me.Panel1.Controls.Add(Me.MetroButton2)
        Me.Panel1.Controls.Add(Me.MetroButton1)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.MenuStrip1)
        Me.Panel1.Location = New System.Drawing.Point(-3, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1189, 553)
        Me.Panel1.TabIndex = 1
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.BackColor = System.Drawing.Color.Transparent
        Me.MetroLabel1.ForeColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.MetroLabel1.Location = New System.Drawing.Point(735, 12)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(257, 19)
        Me.MetroLabel1.TabIndex = 20
        Me.MetroLabel1.Text = "Elrivo - Stock - Version : 31.12.2018.1545"
        '
        'MetroLink4
        '
        Me.MetroLink4.BackColor = System.Drawing.Color.Transparent
        Me.MetroLink4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.MetroLink4.FontSize = MetroFramework.MetroLinkSize.Tall
        Me.MetroLink4.FontWeight = MetroFramework.MetroLinkWeight.Regular
        Me.MetroLink4.ForeColor = System.Drawing.SystemColors.Desktop
        Me.MetroLink4.Location = New System.Drawing.Point(335, -2)
        Me.MetroLink4.Name = "MetroLink4"
        Me.MetroLink4.Size = New System.Drawing.Size(394, 45)
        Me.MetroLink4.TabIndex = 19
        Me.MetroLink4.Text = "Empresa"
        Me.MetroLink4.UseCustomBackColor = True
        Me.MetroLink4.UseCustomForeColor = True
        Me.MetroLink4.UseSelectable = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = My.Resources.Resources.FondoNandeTkuatia
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Location = New System.Drawing.Point(0, 43)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(1189, 510)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'MetroButton3
        '
        Me.MetroButton3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MetroButton3.BackgroundImage = My.Resources.Resources.cruz
        Me.MetroButton3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MetroButton3.Location = New System.Drawing.Point(1155, 2)
        Me.MetroButton3.Name = "MetroButton3"
        Me.MetroButton3.Size = New System.Drawing.Size(29, 18)
        Me.MetroButton3.TabIndex = 5
        Me.MetroButton3.UseSelectable = True
        '
        'MetroButton2
        '
        Me.MetroButton2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MetroButton2.BackgroundImage = My.Resources.Resources.maximizar
        Me.MetroButton2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MetroButton2.Location = New System.Drawing.Point(1118, 2)
        Me.MetroButton2.Name = "MetroButton2"
        Me.MetroButton2.Size = New System.Drawing.Size(31, 20)
        Me.MetroButton2.TabIndex = 4
        Me.MetroButton2.UseSelectable = True
        '
        'MetroButton1
        '
        Me.MetroButton1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MetroButton1.BackgroundImage = My.Resources.Resources.minimizar_signo
        Me.MetroButton1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MetroButton1.Location = New System.Drawing.Point(1083, 2)
        Me.MetroButton1.Name = "MetroButton1"
        Me.MetroButton1.Size = New System.Drawing.Size(29, 19)
        Me.MetroButton1.TabIndex = 3
        Me.MetroButton1.UseSelectable = True
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = System.Drawing.Color.Gray
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.lblpendientesrespuestahoy)
        Me.Panel2.Controls.Add(Me.lblpendientesenviohoy)
        Me.Panel2.Controls.Add(Me.lblrechazadoshoy)
        Me.Panel2.Controls.Add(Me.lblaprobadoshoy)
        Me.Panel2.Controls.Add(Me.lblenviadoshoy)
        Me.Panel2.Controls.Add(Me.lblfechahoy)
        Me.Panel2.Controls.Add(Me.Label5)
        Me.Panel2.Controls.Add(Me.Label4)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Location = New System.Drawing.Point(875, 387)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(300, 153)
        Me.Panel2.TabIndex = 2
        Me.Panel2.Visible = False
        '
        'lblpendientesrespuestahoy
        '
        Me.lblpendientesrespuestahoy.BackColor = System.Drawing.Color.Transparent
        Me.lblpendientesrespuestahoy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblpendientesrespuestahoy.ForeColor = System.Drawing.Color.White
        Me.lblpendientesrespuestahoy.Location = New System.Drawing.Point(143, 127)
        Me.lblpendientesrespuestahoy.Name = "lblpendientesrespuestahoy"
        Me.lblpendientesrespuestahoy.Size = New System.Drawing.Size(140, 19)
        Me.lblpendientesrespuestahoy.TabIndex = 10
        Me.lblpendientesrespuestahoy.Text = "0"
        Me.lblpendientesrespuestahoy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblpendientesenviohoy
        '
        Me.lblpendientesenviohoy.BackColor = System.Drawing.Color.Transparent
        Me.lblpendientesenviohoy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblpendientesenviohoy.ForeColor = System.Drawing.Color.White
        Me.lblpendientesenviohoy.Location = New System.Drawing.Point(143, 105)
        Me.lblpendientesenviohoy.Name = "lblpendientesenviohoy"
        Me.lblpendientesenviohoy.Size = New System.Drawing.Size(140, 19)
        Me.lblpendientesenviohoy.TabIndex = 9
        Me.lblpendientesenviohoy.Text = "0"
        Me.lblpendientesenviohoy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblrechazadoshoy
        '
        Me.lblrechazadoshoy.BackColor = System.Drawing.Color.Transparent
        Me.lblrechazadoshoy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblrechazadoshoy.ForeColor = System.Drawing.Color.White
        Me.lblrechazadoshoy.Location = New System.Drawing.Point(143, 83)
        Me.lblrechazadoshoy.Name = "lblrechazadoshoy"
        Me.lblrechazadoshoy.Size = New System.Drawing.Size(140, 19)
        Me.lblrechazadoshoy.TabIndex = 8
        Me.lblrechazadoshoy.Text = "0"
        Me.lblrechazadoshoy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblaprobadoshoy
        '
        Me.lblaprobadoshoy.BackColor = System.Drawing.Color.Transparent
        Me.lblaprobadoshoy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblaprobadoshoy.ForeColor = System.Drawing.Color.White
        Me.lblaprobadoshoy.Location = New System.Drawing.Point(143, 61)
        Me.lblaprobadoshoy.Name = "lblaprobadoshoy"
        Me.lblaprobadoshoy.Size = New System.Drawing.Size(140, 19)
        Me.lblaprobadoshoy.TabIndex = 7
        Me.lblaprobadoshoy.Text = "0"
        Me.lblaprobadoshoy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblenviadoshoy
        '
        Me.lblenviadoshoy.BackColor = System.Drawing.Color.Transparent
        Me.lblenviadoshoy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblenviadoshoy.ForeColor = System.Drawing.Color.White
        Me.lblenviadoshoy.Location = New System.Drawing.Point(143, 39)
        Me.lblenviadoshoy.Name = "lblenviadoshoy"
        Me.lblenviadoshoy.Size = New System.Drawing.Size(140, 19)
        Me.lblenviadoshoy.TabIndex = 6
        Me.lblenviadoshoy.Text = "0"
        Me.lblenviadoshoy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblfechahoy
        '
        Me.lblfechahoy.BackColor = System.Drawing.Color.Transparent
        Me.lblfechahoy.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblfechahoy.ForeColor = System.Drawing.Color.Black
        Me.lblfechahoy.Location = New System.Drawing.Point(0, 12)
        Me.lblfechahoy.Name = "lblfechahoy"
        Me.lblfechahoy.Size = New System.Drawing.Size(297, 19)
        Me.lblfechahoy.TabIndex = 5
        Me.lblfechahoy.Text = "Comprobantes Electrónicos 23/10/2024"
        Me.lblfechahoy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(3, 127)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(140, 19)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Pendientes Respuesta:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(3, 105)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(140, 19)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Pendientes Envio:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(3, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(140, 19)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Rechazados Hoy:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(3, 61)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(140, 19)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Aprobados Hoy:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(3, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(140, 19)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Enviados Hoy:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MenuStrip1
        '
        Me.MenuStrip1.AutoSize = False
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SistemaToolStripMenuItem, Me.IntegradorToolStripMenuItem, Me.RegistrosToolStripMenuItem, Me.AyudaToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1189, 43)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'SistemaToolStripMenuItem
        '
        Me.SistemaToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConfiguracionToolStripMenuItem})
        Me.SistemaToolStripMenuItem.Name = "SistemaToolStripMenuItem"
        Me.SistemaToolStripMenuItem.Size = New System.Drawing.Size(60, 39)
        Me.SistemaToolStripMenuItem.Text = "Sistema"
        '
        'ConfiguracionToolStripMenuItem
        '
        Me.ConfiguracionToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TiempoDeEsperaParaEnvíosToolStripMenuItem, Me.ConfiguraciónKudeToolStripMenuItem, Me.CambioDeContraseñaToolStripMenuItem})
        Me.ConfiguracionToolStripMenuItem.Name = "ConfiguracionToolStripMenuItem"
        Me.ConfiguracionToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.ConfiguracionToolStripMenuItem.Text = "Configuracion"
        '
        'TiempoDeEsperaParaEnvíosToolStripMenuItem
        '
        Me.TiempoDeEsperaParaEnvíosToolStripMenuItem.Name = "TiempoDeEsperaParaEnvíosToolStripMenuItem"
        Me.TiempoDeEsperaParaEnvíosToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.TiempoDeEsperaParaEnvíosToolStripMenuItem.Text = "Tiempo De Espera"
        '
        'ConfiguraciónKudeToolStripMenuItem
        '
        Me.ConfiguraciónKudeToolStripMenuItem.Name = "ConfiguraciónKudeToolStripMenuItem"
        Me.ConfiguraciónKudeToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.ConfiguraciónKudeToolStripMenuItem.Text = "Configuración Kude"
        '
        'CambioDeContraseñaToolStripMenuItem
        '
        Me.CambioDeContraseñaToolStripMenuItem.Name = "CambioDeContraseñaToolStripMenuItem"
        Me.CambioDeContraseñaToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.CambioDeContraseñaToolStripMenuItem.Text = "Cambio de Contraseña "
        Me.CambioDeContraseñaToolStripMenuItem.Visible = False
        '
        'IntegradorToolStripMenuItem
        '
        Me.IntegradorToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IniciarProcesoToolStripMenuItem})
        Me.IntegradorToolStripMenuItem.Name = "IntegradorToolStripMenuItem"
        Me.IntegradorToolStripMenuItem.Size = New System.Drawing.Size(74, 39)
        Me.IntegradorToolStripMenuItem.Text = "Integrador"
        '
        'IniciarProcesoToolStripMenuItem
        '
        Me.IniciarProcesoToolStripMenuItem.Name = "IniciarProcesoToolStripMenuItem"
        Me.IniciarProcesoToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.IniciarProcesoToolStripMenuItem.Text = "Iniciar Proceso"
        '
        'RegistrosToolStripMenuItem
        '
        Me.RegistrosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PendientesDeEnvíoToolStripMenuItem, Me.PendientesDeRespuestaToolStripMenuItem})
        Me.RegistrosToolStripMenuItem.Name = "RegistrosToolStripMenuItem"
        Me.RegistrosToolStripMenuItem.Size = New System.Drawing.Size(67, 39)
        Me.RegistrosToolStripMenuItem.Text = "Registros"
        '
        'PendientesDeEnvíoToolStripMenuItem
        '
        Me.PendientesDeEnvíoToolStripMenuItem.Name = "PendientesDeEnvíoToolStripMenuItem"
        Me.PendientesDeEnvíoToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.PendientesDeEnvíoToolStripMenuItem.Text = "Pendientes de Envío"
        Me.PendientesDeEnvíoToolStripMenuItem.Visible = False
        '
        'PendientesDeRespuestaToolStripMenuItem
        '
        Me.PendientesDeRespuestaToolStripMenuItem.Name = "PendientesDeRespuestaToolStripMenuItem"
        Me.PendientesDeRespuestaToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.PendientesDeRespuestaToolStripMenuItem.Text = "Pendientes de Respuesta"
        Me.PendientesDeRespuestaToolStripMenuItem.Visible = False
        '
        'AyudaToolStripMenuItem
        '
        Me.AyudaToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ManualesToolStripMenuItem})
        Me.AyudaToolStripMenuItem.Name = "AyudaToolStripMenuItem"
        Me.AyudaToolStripMenuItem.Size = New System.Drawing.Size(53, 39)
        Me.AyudaToolStripMenuItem.Text = "Ayuda"
        '
        'ManualesToolStripMenuItem
        '
        Me.ManualesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IntegradorToolStripMenuItem1, Me.FacturaciónElectronicaToolStripMenuItem})
        Me.ManualesToolStripMenuItem.Name = "ManualesToolStripMenuItem"
        Me.ManualesToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.ManualesToolStripMenuItem.Text = "Manuales"
        Me.ManualesToolStripMenuItem.Visible = False
        '
        'IntegradorToolStripMenuItem1
        '
        Me.IntegradorToolStripMenuItem1.Name = "IntegradorToolStripMenuItem1"
        Me.IntegradorToolStripMenuItem1.Size = New System.Drawing.Size(240, 22)
        Me.IntegradorToolStripMenuItem1.Text = "Manual Integrador"
        '
        'FacturaciónElectronicaToolStripMenuItem
        '
        Me.FacturaciónElectronicaToolStripMenuItem.Name = "FacturaciónElectronicaToolStripMenuItem"
        Me.FacturaciónElectronicaToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.FacturaciónElectronicaToolStripMenuItem.Text = "Manual Facturacion Electrónica"
        '
        'TimerActualizaEstadistica
        '
        '
        'MdiIntegrador
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1186, 554)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MdiIntegrador"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents lblpendientesrespuestahoy As Label
    Friend WithEvents lblpendientesenviohoy As Label
    Friend WithEvents lblrechazadoshoy As Label
    Friend WithEvents lblaprobadoshoy As Label
    Friend WithEvents lblenviadoshoy As Label
    Friend WithEvents lblfechahoy As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents SistemaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConfiguracionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents IntegradorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents IniciarProcesoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RegistrosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PendientesDeEnvíoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PendientesDeRespuestaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AyudaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ManualesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents IntegradorToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents FacturaciónElectronicaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TimerActualizaEstadistica As Timer
    Friend WithEvents MetroButton1 As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroButton3 As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroButton2 As MetroFramework.Controls.MetroButton
    Friend WithEvents TiempoDeEsperaParaEnvíosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConfiguraciónKudeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CambioDeContraseñaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents MetroLink4 As MetroFramework.Controls.MetroLink
End Class
