Imports FacturacionElectronica

''' <summary>
''' Cancelling a sent document by its CDC (CancelacionDeComprobantes_CDC) at the e-invoicing
''' service stand-in, and the grid search (MdBuscador.Buscar_Tabla, BuscadoresGrilla).
''' </summary>
<Collection("BD")>
Public Class CancelacionTests
    Implements IClassFixture(Of ServicioMiFactura)

    Private ReadOnly bd As BaseDeDatos
    Private ReadOnly servicio As ServicioMiFactura

    ''' <summary>
    ''' The sample data point at the service's Url; clients 1 to 3 are deleted before being inserted
    ''' so earlier tests cannot clash, and two of them share a surname for the search tests.
    ''' </summary>
    Public Sub New(bd As BaseDeDatos, servicio As ServicioMiFactura)
        Me.bd = bd
        Me.servicio = servicio
        DatosDeEjemplo(bd, servicio.Url)
        bd.Ejecutar("DELETE FROM CLIENTES WHERE CODCLIENTE IN (1, 2, 3)")
        bd.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, RUC, CODEMPRESA) VALUES (1, '1', 'BENITEZ', 'ANA', '80000002-1', 1)")
        bd.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, RUC, CODEMPRESA) VALUES (2, '2', 'BENITEZ', 'LUIS', '80000003-0', 1)")
        bd.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, RUC, CODEMPRESA) VALUES (3, '3', 'GOMEZ', 'RAUL', '80000004-8', 1)")
    End Sub

    ''' <summary>A sale 001-001-&lt;codigo&gt; sent to the service, so that it has a CDC.</summary>
    Private Function FacturaEnviada(codigo As Integer) As String
        ' NUMVENTA is 001001 followed by the code padded to seven digits: 5101 gives
        ' 0010010005101, which the form finds from 001-001-0005101 or from the bare digits.
        bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODCLIENTE, NUMVENTA, NROTIMBRADO, FECHAVENTA, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, FECGRA) " &
                    "VALUES (" & codigo & ", 1, 1, '001001" & codigo.ToString("0000000") & "', '12345678', '20261201', 0, 100000, 10000, 0, GETDATE())")
        bd.Ejecutar("EXEC dbo.SP_FACTURA_GUARDA_XML " & codigo)
        ' Sends the sale and waits on the task; the CDC is then read from VENTAS, which the send
        ' must already have filled.
        Assert.True(New MiFacturaServices.Ws(servicio.Url).ProcesarLotePorFactura(codigo, "KudeFE", 1, 2, servicio.Url).Result)
        Return bd.Valor("SELECT CDC FROM VENTAS WHERE CODVENTA = " & codigo).ToString()
    End Function

    <Fact>
    Sub CancelaLaFacturaPorSuCdcConElMotivoPedido()
        Dim cdc As String = FacturaEnviada(5101)
        Dim f As New CancelacionDeComprobantes_CDC
        f.Show()
        Assert.Equal({"Factura", "NotaCredito", "NotaRemision"}, f.cbTipoComprobante.Items.Cast(Of String))
        f.cbTipoComprobante.SelectedItem = "Factura"
        f.txt_NroComprobante.Text = "001-001-0005101"
        ' The handler types the cancellation reason into the input box; CancelarComprobante
        ' returns the outcome as text.
        Using cajas As New Dialogos(Sub(caja) Dialogos.Escribir(caja, "Error en el precio"))
            Assert.Equal("Comprobante cancelado. CDC: " & cdc, f.CancelarComprobante())
            Assert.Equal({"Cancelación de comprobantes: Motivo de la cancelación del CDC:" & vbCrLf & cdc}, cajas.Vistos)
        End Using
        Assert.Equal(cdc, f.lbl_cdc.Text)

        ' The service refuses a second cancellation; the form says so and the reason goes to the log.
        Using cajas As New Dialogos(Sub(caja) If caja.Controls.OfType(Of TextBox).Any() Then Dialogos.Escribir(caja, "Otra vez") Else caja.DialogResult = DialogResult.OK)
            f.btn_enviar.PerformClick()
            Assert.Equal("Cancelación de comprobantes: No se pudo cancelar el comprobante (ver LOG_FAC_ELECTRONICA).", cajas.Vistos.Last())
        End Using
        ' The refusal reason is stored in LOG_FAC_ELECTRONICA under the sale's code with
        ' CODTIPOMOV 2.
        Assert.Contains("ya fue anulado", bd.Valor("SELECT MAX(DESCRIPCION) FROM LOG_FAC_ELECTRONICA WHERE CODIGO = 5101 AND CODTIPOMOV = 2").ToString())
        f.btn_limpiar.PerformClick()
        Assert.Equal("", f.txt_NroComprobante.Text)
        Assert.Equal("", f.lbl_cdc.Text)
        f.Close()
    End Sub

    <Fact>
    Sub SinCdcOSinMotivoNoCancela()
        Dim f As New CancelacionDeComprobantes_CDC
        f.Show()
        f.cbTipoComprobante.SelectedItem = "NotaCredito"
        f.txt_NroComprobante.Text = "0010019999999"
        ' No sale has this number, so the message comes back and the CDC label stays empty.
        Assert.Equal("No se encontró el CDC del comprobante.", f.CancelarComprobante())
        Assert.Equal("", f.lbl_cdc.Text)

        Dim cdc As String = FacturaEnviada(5102)
        f.cbTipoComprobante.SelectedItem = "Factura"
        f.txt_NroComprobante.Text = "0010010005102"
        ' Cancelling the reason box stops the cancellation, yet the CDC label already shows the
        ' CDC that was found.
        Using cajas As New Dialogos(Sub(caja) CType(caja.CancelButton, Button).PerformClick())
            Assert.Equal("Cancelación no realizada: falta el motivo.", f.CancelarComprobante())
        End Using
        Assert.Equal(cdc, f.lbl_cdc.Text)
        f.Close()
    End Sub

    <Fact>
    Sub BuscarTablaDevuelveLaFilaElegidaConSusCamposExtra()
        ' Filled inside the handler, which runs while Buscar_Tabla has BuscadoresGrilla open.
        Dim titulo As String = Nothing, columnas As String() = Nothing, filas As Integer
        Using cajas As New Dialogos(Sub(caja)
                                        Dim b = CType(caja, BuscadoresGrilla)
                                        titulo = b.Text
                                        columnas = b.dgvResultados.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.HeaderText).ToArray()
                                        filas = b.dgvResultados.Rows.Count
                                        ' Picks the row whose cell 4 (the second extra field,
                                        ' Nombre) is LUIS; columns are key, number, description,
                                        ' then the two extra fields.
                                        b.dgvResultados.CurrentCell = b.dgvResultados.Rows.Cast(Of DataGridViewRow).First(Function(r) "LUIS".Equals(r.Cells(4).Value)).Cells(0)
                                        b.btn_Aceptar.PerformClick()
                                    End Sub)
            ' PrimerasPalabras narrows the rows to descriptions starting with the word, which
            ' leaves the two clients sharing that surname.
            MdBuscador.Buscar_Tabla(Fn.Utils.TipoBase.ms, "CLIENTES", "APELLIDO + ', ' + NOMBRE", "CODCLIENTE", "NUMCLIENTE", "Clientes", "CODEMPRESA = 1", "",
                                    "", "RUC", "R.U.C.", "NOMBRE", "Nombre", PrimerasPalabras:="BENITEZ")
        End Using
        Assert.Equal("Clientes", titulo)
        Assert.Equal({"Código", "Número", "Descripción", "R.U.C.", "Nombre"}, columnas)
        Assert.Equal(2, filas)
        ' Accepting copies the chosen row into the MdBuscador globals: key, number, description
        ' and both extra fields.
        Assert.Equal("2", MdBuscador.Campo_clave_tablas)
        Assert.Equal("2", MdBuscador.Campo_numero_tablas)
        Assert.Equal("BENITEZ, LUIS", MdBuscador.Campo_descripcion_tablas)
        Assert.Equal("80000003-0", MdBuscador.Campo1_clave)
        Assert.Equal("LUIS", MdBuscador.Campo2_clave)
    End Sub

    <Fact>
    Sub BuscarTablaAgrupaYCancelarDejaCeros()
        Dim filas As New List(Of String)
        Using cajas As New Dialogos(Sub(caja)
                                        Dim b = CType(caja, BuscadoresGrilla)
                                        ' Cells 2 and 3 are the description and the first extra
                                        ' field, here COUNT(*).
                                        filas.AddRange(b.dgvResultados.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(2).Value & "=" & r.Cells(3).Value)))
                                        b.btn_Cancelar.PerformClick()
                                    End Sub)
            ' GROUP BY with HAVING keeps only surnames with more than one client; key and number
            ' must be aggregates to be valid in that query.
            MdBuscador.Buscar_Tabla(Fn.Utils.TipoBase.ms, "CLIENTES", "APELLIDO", "MIN(CODCLIENTE)", "MIN(NUMCLIENTE)", sentencia_where:="CODEMPRESA = 1",
                                    group_by:="APELLIDO", having:="COUNT(*) > 1", opCampo1:="COUNT(*)", opCampo1Text:="Cantidad")
        End Using
        Assert.Equal({"BENITEZ=2"}, filas)
        ' Cancel leaves "0" in the key and description globals.
        Assert.Equal("0", MdBuscador.Campo_clave_tablas)
        Assert.Equal("0", MdBuscador.Campo_descripcion_tablas)
    End Sub
End Class
