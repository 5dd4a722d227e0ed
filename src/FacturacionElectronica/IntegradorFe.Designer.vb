<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IntegradorFe
    Inherits MetroFramework.Forms.MetroForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle3 as DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IntegradorFe))
        Me.btniniciarprocesos = New MetroFramework.Controls.MetroButton()
        Me.btndetenerprocesos = New MetroFramework.Controls.MetroButton()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.LOGENVIO = New System.Windows.Forms.TextBox()
        Me.TimerProceso = New System.Windows.Forms.Timer(Me.components)
        Me.dgvPendientesRespuesta = New System.Windows.Forms.DataGridView()
        Me.cbTipoComprobante_env = New System.Windows.Forms.ComboBox()
        Me.btnMarcarTodoPendResp = New MetroFramework.Controls.MetroButton()
        Me.btn_refresh_pend = New MetroFramework.Controls.MetroButton()
        Me.btn_Enviar_pend_env = New MetroFramework.Controls.MetroButton()
        Me.btnlimpiarenvio = New System.Windows.Forms.Button()
        Me.MetroLink4 = New MetroFramework.Controls.MetroLink()
        CType(Me.dgvPendientesRespuesta, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btniniciarprocesos
        '
        Me.btniniciarprocesos.Location = New System.Drawing.Point(144, 92)
        Me.btniniciarprocesos.Name = "btniniciarprocesos"
        Me.btniniciarprocesos.Size = New System.Drawing.Size(106, 31)
        Me.btniniciarprocesos.Style = MetroFramework.MetroColorStyle.Green
        Me.btniniciarprocesos.TabIndex = 0
        Me.btniniciarprocesos.Text = "Iniciar Proceso"
        Me.btniniciarprocesos.UseSelectable = True
        '
        'btndetenerprocesos
        '
        Me.btndetenerprocesos.Location = New System.Drawing.Point(24, 92)
        Me.btndetenerprocesos.Name = "btndetenerprocesos"
        Me.btndetenerprocesos.Size = New System.Drawing.Size(105, 31)
        Me.btndetenerprocesos.Style = MetroFramework.MetroColorStyle.Green
        Me.btndetenerprocesos.TabIndex = 1
        Me.btndetenerprocesos.Text = "Detener Proceso"
        Me.btndetenerprocesos.UseSelectable = True
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.FontSize = MetroFramework.MetroLabelSize.Tall
        Me.MetroLabel1.Location = New System.Drawing.Point(23, 126)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(251, 25)
        Me.MetroLabel1.TabIndex = 2
        Me.MetroLabel1.Text = "Log de Envío de Comprobantes"
        Me.MetroLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LOGENVIO
        '
        Me.LOGENVIO.Location = New System.Drawing.Point(23, 164)
        Me.LOGENVIO.Multiline = True
        Me.LOGENVIO.Name = "LOGENVIO"
        Me.LOGENVIO.ReadOnly = True
        Me.LOGENVIO.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.LOGENVIO.Size = New System.Drawing.Size(362, 300)
        Me.LOGENVIO.TabIndex = 3
        '
        'TimerProceso
        '
        '
        'dgvPendientesRespuesta
        '
        Me.dgvPendientesRespuesta.AllowUserToAddRows = False
        Me.dgvPendientesRespuesta.AllowUserToDeleteRows = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Silver
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        Me.dgvPendientesRespuesta.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvPendientesRespuesta.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dgvPendientesRespuesta.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPendientesRespuesta.Location = New System.Drawing.Point(413, 164)
        Me.dgvPendientesRespuesta.Name = "dgvPendientesRespuesta"
        Me.dgvPendientesRespuesta.Size = New System.Drawing.Size(503, 300)
        Me.dgvPendientesRespuesta.TabIndex = 8
        '
        'cbTipoComprobante_env
        '
        Me.cbTipoComprobante_env.AllowDrop = True
        Me.cbTipoComprobante_env.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTipoComprobante_env.FormattingEnabled = True
        Me.cbTipoComprobante_env.Location = New System.Drawing.Point(445, 130)
        Me.cbTipoComprobante_env.Name = "cbTipoComprobante_env"
        Me.cbTipoComprobante_env.Size = New System.Drawing.Size(121, 21)
        Me.cbTipoComprobante_env.TabIndex = 9
        '
        'btnMarcarTodoPendResp
        '
        Me.btnMarcarTodoPendResp.Location = New System.Drawing.Point(572, 120)
        Me.btnMarcarTodoPendResp.Name = "btnMarcarTodoPendResp"
        Me.btnMarcarTodoPendResp.Size = New System.Drawing.Size(83, 31)
        Me.btnMarcarTodoPendResp.Style = MetroFramework.MetroColorStyle.Green
        Me.btnMarcarTodoPendResp.TabIndex = 12
        Me.btnMarcarTodoPendResp.Text = "Marcar todo"
        Me.btnMarcarTodoPendResp.UseSelectable = True
        '
        'btn_refresh_pend
        '
        Me.btn_refresh_pend.Location = New System.Drawing.Point(661, 120)
        Me.btn_refresh_pend.Name = "btn_refresh_pend"
        Me.btn_refresh_pend.Size = New System.Drawing.Size(63, 31)
        Me.btn_refresh_pend.Style = MetroFramework.MetroColorStyle.Green
        Me.btn_refresh_pend.TabIndex = 13
        Me.btn_refresh_pend.Text = "Refresh"
        Me.btn_refresh_pend.UseSelectable = True
        '
        'btn_Enviar_pend_env
        '
        Me.btn_Enviar_pend_env.Location = New System.Drawing.Point(853, 120)
        Me.btn_Enviar_pend_env.Name = "btn_Enviar_pend_env"
        Me.btn_Enviar_pend_env.Size = New System.Drawing.Size(63, 31)
        Me.btn_Enviar_pend_env.Style = MetroFramework.MetroColorStyle.Green
        Me.btn_Enviar_pend_env.TabIndex = 14
        Me.btn_Enviar_pend_env.Text = "Enviar"
        Me.btn_Enviar_pend_env.UseSelectable = True
        '
        'btnlimpiarenvio
        '
        Me.btnlimpiarenvio.Image = My.Resources.Resources.escoba2
        Me.btnlimpiarenvio.Location = New System.Drawing.Point(340, 130)
        Me.btnlimpiarenvio.Name = "btnlimpiarenvio"
        Me.btnlimpiarenvio.Size = New System.Drawing.Size(45, 25)
        Me.btnlimpiarenvio.TabIndex = 6
        Me.btnlimpiarenvio.UseVisualStyleBackColor = True
        '
        'MetroLink4
        '
        Me.MetroLink4.BackColor = System.Drawing.Color.Transparent
        Me.MetroLink4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.MetroLink4.FontSize = MetroFramework.MetroLinkSize.Tall
        Me.MetroLink4.FontWeight = MetroFramework.MetroLinkWeight.Regular
        Me.MetroLink4.ForeColor = System.Drawing.SystemColors.Desktop
        Me.MetroLink4.Location = New System.Drawing.Point(536, 22)
        Me.MetroLink4.Name = "MetroLink4"
        Me.MetroLink4.Size = New System.Drawing.Size(394, 32)
        Me.MetroLink4.TabIndex = 20
        Me.MetroLink4.Text = "Empresa"
        Me.MetroLink4.UseCustomBackColor = True
        Me.MetroLink4.UseCustomForeColor = True
        Me.MetroLink4.UseSelectable = True
        '
        'IntegradorFe
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(932, 508)
        Me.Controls.Add(Me.MetroLink4)
        Me.Controls.Add(Me.btn_Enviar_pend_env)
        Me.Controls.Add(Me.btn_refresh_pend)
        Me.Controls.Add(Me.btnMarcarTodoPendResp)
        Me.Controls.Add(Me.cbTipoComprobante_env)
        Me.Controls.Add(Me.dgvPendientesRespuesta)
        Me.Controls.Add(Me.btnlimpiarenvio)
        Me.Controls.Add(Me.LOGENVIO)
        Me.Controls.Add(Me.MetroLabel1)
        Me.Controls.Add(Me.btniniciarprocesos)
        Me.Controls.Add(Me.btndetenerprocesos)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Name = "IntegradorFe"
        Me.Style = MetroFramework.MetroColorStyle.Green
        Me.Text = "Envío Automático de Comprobantes Electrónicos - "
        CType(Me.dgvPendientesRespuesta, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents btniniciarprocesos As MetroFramework.Controls.MetroButton
    Friend WithEvents btndetenerprocesos As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents LOGENVIO As System.Windows.Forms.TextBox
    Friend WithEvents btnlimpiarenvio As System.Windows.Forms.Button
    Friend WithEvents TimerProceso As System.Windows.Forms.Timer
    Friend WithEvents dgvPendientesRespuesta As System.Windows.Forms.DataGridView
    Friend WithEvents cbTipoComprobante_env As System.Windows.Forms.ComboBox
    Friend WithEvents btnMarcarTodoPendResp As MetroFramework.Controls.MetroButton
    Friend WithEvents btn_refresh_pend As MetroFramework.Controls.MetroButton
    Friend WithEvents btn_Enviar_pend_env As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroLink4 As MetroFramework.Controls.MetroLink
End Class
