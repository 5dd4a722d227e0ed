<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CancelacionDeComprobantes_CDC
    Inherits MetroFramework.Forms.MetroForm

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btn_enviar = New System.Windows.Forms.Button()
        Me.btn_limpiar = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txt_NroComprobante = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lbl_cdc = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cbTipoComprobante = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'btn_enviar
        '
        Me.btn_enviar.BackColor = System.Drawing.Color.Silver
        Me.btn_enviar.FlatAppearance.BorderSize = 0
        Me.btn_enviar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_enviar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_enviar.Location = New System.Drawing.Point(312, 47)
        Me.btn_enviar.Name = "btn_enviar"
        Me.btn_enviar.Size = New System.Drawing.Size(75, 23)
        Me.btn_enviar.TabIndex = 19
        Me.btn_enviar.Text = "Enviar"
        Me.btn_enviar.UseVisualStyleBackColor = False
        '
        'btn_limpiar
        '
        Me.btn_limpiar.BackColor = System.Drawing.Color.Silver
        Me.btn_limpiar.FlatAppearance.BorderSize = 0
        Me.btn_limpiar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_limpiar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_limpiar.Location = New System.Drawing.Point(312, 15)
        Me.btn_limpiar.Name = "btn_limpiar"
        Me.btn_limpiar.Size = New System.Drawing.Size(75, 23)
        Me.btn_limpiar.TabIndex = 18
        Me.btn_limpiar.Text = "Limpiar"
        Me.btn_limpiar.UseVisualStyleBackColor = False
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(31, 76)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(108, 16)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Nº Comprobante"
        '
        'txt_NroComprobante
        '
        Me.txt_NroComprobante.BackColor = System.Drawing.SystemColors.ControlLight
        Me.txt_NroComprobante.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txt_NroComprobante.Location = New System.Drawing.Point(39, 93)
        Me.txt_NroComprobante.Name = "txt_NroComprobante"
        Me.txt_NroComprobante.Size = New System.Drawing.Size(113, 20)
        Me.txt_NroComprobante.TabIndex = 16
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(31, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(131, 16)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Tipo de comprobante"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(76, 131)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(38, 16)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "CDC"
        '
        'lbl_cdc
        '
        Me.lbl_cdc.AutoSize = True
        Me.lbl_cdc.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_cdc.Location = New System.Drawing.Point(71, 157)
        Me.lbl_cdc.Name = "lbl_cdc"
        Me.lbl_cdc.Size = New System.Drawing.Size(45, 14)
        Me.lbl_cdc.TabIndex = 21
        Me.lbl_cdc.Text = "lbl_cdc"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(69, 191)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(262, 13)
        Me.Label7.TabIndex = 22
        Me.Label7.Text = "Favor verifique el CDC, el proceso no se podrá revertir"
        '
        'cbTipoComprobante
        '
        Me.cbTipoComprobante.BackColor = System.Drawing.SystemColors.ControlLight
        Me.cbTipoComprobante.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTipoComprobante.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbTipoComprobante.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbTipoComprobante.FormattingEnabled = True
        Me.cbTipoComprobante.Location = New System.Drawing.Point(39, 31)
        Me.cbTipoComprobante.Name = "cbTipoComprobante"
        Me.cbTipoComprobante.Size = New System.Drawing.Size(113, 22)
        Me.cbTipoComprobante.TabIndex = 23
        '
        'CancelacionDeComprobantes_CDC
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(409, 261)
        Me.Controls.Add(Me.cbTipoComprobante)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lbl_cdc)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btn_enviar)
        Me.Controls.Add(Me.btn_limpiar)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txt_NroComprobante)
        Me.Controls.Add(Me.Label1)
        Me.Name = "CancelacionDeComprobantes"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btn_enviar As System.Windows.Forms.Button
    Friend WithEvents btn_limpiar As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txt_NroComprobante As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbl_cdc As System.Windows.Forms.Label
    Friend WithEvents cbTipoComprobante As Windows.Forms.ComboBox
    Friend WithEvents Label7 As Windows.Forms.Label
End Class
