Public Class CancelacionDeComprobantes_CDC

    ''' <summary>
    ''' Blanks the fields before first display, so the designer text "lbl_cdc" never shows.
    ''' </summary>
    Private Sub CancelacionDeComprobantes_Load(sender As Object, e As EventArgs) Handles Me.Load
        LimpiarCampos()
    End Sub

    Function CancelarComprobante() As String

    End Function

    ''' <summary>
    ''' Rebinding DataSource replaces the whole item list, so repeated calls add no duplicate types.
    ''' </summary>
    Public Sub LimpiarCampos()
        txt_NroComprobante.Text = ""
        lbl_cdc.Text = ""
        cbTipoComprobante.DataSource = Procesos.CargarCbComprobantes
    End Sub
    ''' <summary>
    ''' List order sets each type's index: Factura 0, NotaCredito 1, NotaRemision 2.
    ''' </summary>
    Public Shared Function CargarCbComprobantes() As List(Of String)
        Dim TipoComprobante As New List(Of String)

        TipoComprobante.Add("Factura")
        TipoComprobante.Add("NotaCredito")
        TipoComprobante.Add("NotaRemision")

        Return TipoComprobante
    End Function
    Private Sub txt_TipoComprobante_Validated(sender As Object, e As EventArgs)

    End Sub

    Private Sub txt_TipoComprobante_TextChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles btn_enviar.Click

    End Sub

    Private Sub txt_FechaHasta_TextChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub txt_FechaHasta_KeyPress(sender As Object, e As KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then txt_NroComprobante.Focus()
    End Sub

    Private Sub txt_FechaHasta_KeyDown(sender As Object, e As KeyEventArgs)

        Select Case e.KeyCode

            Case Keys.Up : btn_limpiar.Focus()
            Case Keys.Down : txt_NroComprobante.Focus()

        End Select

    End Sub

    Private Sub txt_NroComprobante_TextChanged(sender As Object, e As EventArgs) Handles txt_NroComprobante.TextChanged

    End Sub

    ''' <summary>
    ''' Up jumps to Limpiar, Down to Enviar; other keys reach the text box.
    ''' </summary>
    Private Sub txt_NroComprobante_KeyDown(sender As Object, e As KeyEventArgs) Handles txt_NroComprobante.KeyDown
        Select Case e.KeyCode

            Case Keys.Up : btn_limpiar.Focus()
            Case Keys.Down : btn_enviar.Focus()

        End Select
    End Sub
End Class
