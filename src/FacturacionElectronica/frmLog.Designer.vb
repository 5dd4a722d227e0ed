<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLog
    Inherits MetroFramework.Forms.MetroForm

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txt_Log = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'txt_Log
        '
        Me.txt_Log.BackColor = System.Drawing.Color.Black
        Me.txt_Log.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txt_Log.ForeColor = System.Drawing.Color.Lime
        Me.txt_Log.Location = New System.Drawing.Point(12, 12)
        Me.txt_Log.Name = "txt_Log"
        Me.txt_Log.ReadOnly = True
        Me.txt_Log.Size = New System.Drawing.Size(677, 439)
        Me.txt_Log.TabIndex = 0
        Me.txt_Log.Text = ""
        '
        'frmLog
        '
        Me.ClientSize = New System.Drawing.Size(704, 463)
        Me.Controls.Add(Me.txt_Log)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmLog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txt_Log As System.Windows.Forms.RichTextBox
End Class
