''' <summary>
''' Looks up the electronic document code (CDC) of a sales, return or transfer record from its
''' number and the chosen document type. It then asks for a reason and asks the web service, whose
''' address is read from VENTASCONFIG, to cancel that CDC. The parallel arrays tablas, claves,
''' numeros and movimientos are read by the combo's SelectedIndex, so their order must match the
''' combo's item order. The send button runs CancelarComprobante and shows its result text or any
''' exception message. lbl_cdc holds the found CDC between the lookup and the service call.
''' </summary>
Public Class CancelacionDeComprobantes_CDC

    Private Sub CancelacionDeComprobantes_Load(sender As Object, e As EventArgs) Handles Me.Load
        LimpiarCampos()
    End Sub

    ''' <summary>
    ''' Tables of the combo's types, by index: Factura 0, NotaCredito 1, NotaRemision 2 (movement
    ''' codes of TIPOMOVIMIENTO: 2, 4, 1).
    ''' </summary>
    Private ReadOnly tablas() As String = {"VENTAS", "DEVOLUCION", "TRANFERENCIA"}
    Private ReadOnly claves() As String = {"CODVENTA", "CODDEVOLUCION", "CODTRANSFERENCIA"}
    Private ReadOnly numeros() As String = {"NUMVENTA", "NUMDEVOLUCION", "NUMTRANSFERENCIA"}
    Private ReadOnly movimientos() As Short = {IntegradorFe.codigoMovVenta, IntegradorFe.codigoMovDev, IntegradorFe.codigoMovNotaRemision}

    ''' <summary>
    ''' Shows in lbl_cdc the CDC of the document of the chosen type and number, asks the reason and
    ''' cancels it at the service (VENTASCONFIG.FAC_URL). Returns the outcome to report.
    ''' </summary>
    Function CancelarComprobante() As String
        ' With no selection the index is -1, so the array reads below throw; Button2_Click catches
        ' this and shows the message.
        Dim i As Integer = cbTipoComprobante.SelectedIndex
        Dim codigo As Long
        Dim ser As New BD.ABD
        Dim cmd As New System.Data.SqlClient.SqlCommand("SELECT " & claves(i) & ", CDC FROM " & tablas(i) & " WHERE " & numeros(i) & " = @numero AND CODEMPRESA = 1", ser.Abrir())
        ' Dashes and outer spaces are removed before the match, so "001-001-0000123" is searched
        ' as "0010010000123".
        cmd.Parameters.AddWithValue("@numero", txt_NroComprobante.Text.Replace("-", "").Trim())
        Using dr = cmd.ExecuteReader()
            lbl_cdc.Text = ""
            ' With no matching row or a null CDC, the label stays empty, and CancelarComprobante
            ' returns at the empty-label check before calling the service.
            If dr.Read() AndAlso Not IsDBNull(dr("CDC")) Then
                ' The first column is the record's key from claves, which is passed to Anular.
                codigo = dr(0)
                lbl_cdc.Text = dr("CDC")
            End If
        End Using
        ' The connection is closed only after the reader is disposed by the Using block.
        ser.Cerrar(cmd.Connection)
        If lbl_cdc.Text = "" Then Return "No se encontró el CDC del comprobante."
        Dim motivo As String = InputBox("Motivo de la cancelación del CDC:" & vbCrLf & lbl_cdc.Text, "Cancelación de comprobantes")
        ' If the input box is cancelled it returns an empty string, so this check also stops a
        ' cancelled prompt.
        If motivo.Trim() = "" Then Return "Cancelación no realizada: falta el motivo."
        Dim url As String = New Funcion.Funcion().ExecuteScalar("SELECT FAC_URL FROM VENTASCONFIG")
        If New MiFacturaServices.Ws(url).Anular(codigo, lbl_cdc.Text, motivo, 1, movimientos(i)) Then
            Return "Comprobante cancelado. CDC: " & lbl_cdc.Text
        End If
        Return "No se pudo cancelar el comprobante (ver LOG_FAC_ELECTRONICA)."
    End Function

    Public Sub LimpiarCampos() Handles btn_limpiar.Click
        txt_NroComprobante.Text = ""
        lbl_cdc.Text = ""
        cbTipoComprobante.DataSource = Procesos.CargarCbComprobantes
    End Sub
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

    ''' <summary>
    ''' Exceptions from the lookup or the service are shown as a critical message and do not reach
    ''' the form.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles btn_enviar.Click
        Try
            MsgBox(CancelarComprobante(), MsgBoxStyle.Information, "Cancelación de comprobantes")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Cancelación de comprobantes")
        End Try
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

    Private Sub txt_NroComprobante_KeyDown(sender As Object, e As KeyEventArgs) Handles txt_NroComprobante.KeyDown
        Select Case e.KeyCode

            Case Keys.Up : btn_limpiar.Focus()
            Case Keys.Down : btn_enviar.Focus()

        End Select
    End Sub
End Class
