Imports System.Drawing
Imports System.Windows.Forms

' Ventana modal pequeña para pedir un dato (por ejemplo la contraseña del certificado)
Public Class InputBoxMT
    Inherits Form

    Private ReadOnly lblMensaje As New Label()
    Private ReadOnly txtEntrada As New TextBox()
    Private ReadOnly btnAceptar As New Button()
    Private ReadOnly btnCancelar As New Button()

    ''' <summary>
    ''' Builds the whole dialog in code; a caller shows it with ShowDialog and then reads UserInput.
    ''' </summary>
    Public Sub New(prompt As String, title As String, isPassword As Boolean)
        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(360, 120)

        lblMensaje.Text = prompt
        ' Every control spans x 12 to 348, leaving a 12-pixel margin on each side of the 360-wide
        ' client area.
        lblMensaje.SetBounds(12, 12, 336, 20)

        txtEntrada.SetBounds(12, 40, 336, 20)
        txtEntrada.UseSystemPasswordChar = isPassword

        btnAceptar.Text = "Aceptar"
        ' A button's DialogResult closes the modal form with that result, so neither button needs
        ' a click handler.
        btnAceptar.DialogResult = DialogResult.OK
        btnAceptar.SetBounds(192, 80, 75, 25)

        btnCancelar.Text = "Cancelar"
        btnCancelar.DialogResult = DialogResult.Cancel
        ' 273 is 192 + 75 + 6, so Cancelar ends at 348, level with the text box's right edge.
        btnCancelar.SetBounds(273, 80, 75, 25)

        Controls.AddRange(New Control() {lblMensaje, txtEntrada, btnAceptar, btnCancelar})
        ' Enter presses Aceptar and Escape presses Cancelar.
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
    End Sub

    ' Lo que el usuario escribió (vacío si canceló)
    Public ReadOnly Property UserInput As String
        Get
            ' An OK with an empty box also returns "", so callers cannot tell it from a cancel.
            If DialogResult = DialogResult.OK Then Return txtEntrada.Text
            Return ""
        End Get
    End Property
End Class
