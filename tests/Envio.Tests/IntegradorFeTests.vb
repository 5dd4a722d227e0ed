Imports System.IO
Imports System.Text
Imports System.Threading
Imports FacturacionElectronica
Imports Newtonsoft.Json.Linq

''' <summary>
''' The sending window (IntegradorFe) driven as its user drives it, against the SQL Server stand-in
''' and the e-invoicing service stand-in. Each test puts in its own documents (distinct keys).
''' </summary>
<Collection("BD")>
Public Class IntegradorFeTests
    Implements IClassFixture(Of ServicioMiFactura)

    ''' <summary>
    ''' Database fixture handed in by the "BD" collection. Every helper below runs its SQL through
    ''' it, and so do the checks on what the window wrote back.
    ''' </summary>
    Private ReadOnly bd As BaseDeDatos

    ''' <summary>
    ''' xUnit builds a new instance for each test. The sample data, the client row and the settings
    ''' file are therefore reset before every test opens its window.
    ''' </summary>
    Public Sub New(bd As BaseDeDatos, servicio As ServicioMiFactura)
        Me.bd = bd
        ' Loads the shared sample data and points it at the service fixture's URL, before the
        ' client row below is replaced.
        DatosDeEjemplo(bd, servicio.Url)
        ' Deleting first lets the following INSERT run again on each construction without a
        ' duplicate-key failure on CODCLIENTE 1.
        bd.Ejecutar("DELETE FROM CLIENTES WHERE CODCLIENTE = 1")
        bd.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, RUC, CODEMPRESA) VALUES (1, '1', 'BENITEZ', 'ANA', '80000002-1', 1)")
        ' Short pauses: 100 ms after each document, a timed run every 3 s.
        Dim json As JObject = LeerAjustes()
        ' The settings file holds these values as strings, so they are written as "100" and "3000"
        ' rather than as numbers.
        json("ApiSettings")("TiempoPorFactura") = "100"
        json("ApiSettings")("Periodo") = "3000"
        ' Saved before any test calls Abrir, so the window built there reads the shortened period.
        GuardarAjustes(json)
    End Sub

    ' ---- test data: one document of each type, number 001-001-<codigo> ----

    Private Shared Function Numero(codigo As Integer) As String
        ' Pads the code to seven digits after the fixed 001001 prefix. For example, 1101 gives
        ' "0010010001101", the 13-character number that the log assertions compare against.
        Return "001001" & codigo.ToString("0000000")
    End Function

    ''' <summary>
    ''' When numventa is Nothing, If() falls back to Numero(codigo). Passing a value lets a test
    ''' store a malformed number such as "00100".
    ''' </summary>
    Private Sub Factura(codigo As Integer, Optional numventa As String = Nothing)
        bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODCLIENTE, NUMVENTA, NROTIMBRADO, FECHAVENTA, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, FECGRA) " &
                    "VALUES (" & codigo & ", 1, 1, '" & If(numventa, Numero(codigo)) & "', '12345678', '20261201', 0, 100000, 10000, 0, GETDATE())")
    End Sub

    ''' <summary>
    ''' codventa is written into the CODVENTA column, tying the credit note to a sale. One test
    ''' passes 0 so that no sale row matches.
    ''' </summary>
    Private Sub NotaCredito(codigo As Integer, codventa As Integer)
        bd.Ejecutar("INSERT INTO DEVOLUCION (CODDEVOLUCION, CODEMPRESA, CODCLIENTE, CODVENTA, NUMDEVOLUCION, TIMBRADO, FECHADEVOLUCION, TOTAL, FECGRA) " &
                    "VALUES (" & codigo & ", 1, 1, " & codventa & ", '" & Numero(codigo) & "', '12345678', '20261202', 55000, GETDATE())")
    End Sub

    ''' <summary>
    ''' Same pattern as Factura for the TRANFERENCIA table, which has no client and no totals.
    ''' </summary>
    Private Sub NotaRemision(codigo As Integer)
        bd.Ejecutar("INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, NUMTRANSFERENCIA, NROTIMBRADO, FECHATRANSFERENCIA, FECGRA) " &
                    "VALUES (" & codigo & ", 1, '" & Numero(codigo) & "', '12345678', '20261203', GETDATE())")
    End Sub

    ''' <summary>
    ''' Purchase documents carry a TOTAL but no client column.
    ''' </summary>
    Private Sub NotaCompra(codigo As Integer)
        bd.Ejecutar("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, NUMCOMPRA, NROTIMBRADO, FECHACOMPRA, TOTAL, FECGRA) " &
                    "VALUES (" & codigo & ", 1, '" & Numero(codigo) & "', '12345678', '20261204', 75000, GETDATE())")
    End Sub

    ' ---- the window ----

    Private Shared Function Abrir() As IntegradorFe
        ' Show followed by DoEvents lets the form's load-time handlers run, so the grid is filled
        ' before the caller inspects it.
        Dim f As New IntegradorFe(Fn.Utils.ReadJsonConfig_periodo())
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Function Grilla(f As Form) As DataGridView
        ' Every grid helper goes through this one named control.
        Return Ctl(Of DataGridView)(f, "dgvPendientesRespuesta")
    End Function

    ''' <summary>The grid's rows as "TIPOMOVIMIENTO CODIGO".</summary>
    Private Shared Function Filas(f As Form) As List(Of String)
        ' Skips the placeholder new row. CLng normalises whatever numeric type CODIGO holds, so a
        ' row reads like "Factura 1101".
        Return Grilla(f).Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).
            Select(Function(r) r.Cells("TIPOMOVIMIENTO").Value.ToString() & " " & CLng(r.Cells("CODIGO").Value)).ToList()
    End Function

    Private Shared Sub Tipo(f As Form, texto As String)
        ' Assigning SelectedItem raises the combo's change event. DoEvents lets the resulting grid
        ' reload finish before the next read.
        Ctl(Of ComboBox)(f, "cbTipoComprobante_env").SelectedItem = texto
        Application.DoEvents()
    End Sub

    Private Shared Sub Marcar(f As Form, codigo As Integer)
        For Each r As DataGridViewRow In Grilla(f).Rows
            ' Cell 0 is the unnamed first column that the column-name test skips. Setting it to
            ' True is how a row is checked for sending.
            If Not r.IsNewRow AndAlso CLng(r.Cells("CODIGO").Value) = codigo Then r.Cells(0).Value = True
        Next
    End Sub

    Private Shared Sub Pulsar(f As Form, boton As String)
        ' PerformClick runs the click handler at once. DoEvents then drains any messages it
        ' posted.
        Ctl(Of Button)(f, boton).PerformClick()
        Application.DoEvents()
    End Sub

    Private Shared Function Log(f As Form) As String
        ' Normalises Windows line breaks so the assertions can join expected log lines with vbLf.
        Return Ctl(Of TextBox)(f, "LOGENVIO").Text.Replace(vbCrLf, vbLf)
    End Function

    ''' <summary>Keeps the window's messages flowing until the condition holds.</summary>
    Private Shared Sub Esperar(condicion As Func(Of Boolean), Optional segundos As Integer = 60)
        ' The deadline is fixed once, so a condition that keeps failing throws after about the
        ' given number of seconds.
        Dim limite As Date = Now.AddSeconds(segundos)
        ' The condition is tested before any wait, so a condition that already holds returns at
        ' once.
        Do Until condicion()
            If Now > limite Then Throw New TimeoutException("La condición no se cumplió en " & segundos & " s")
            ' Pumping messages keeps the UI thread responsive while the window's sending work
            ' proceeds and updates the form.
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Accepted and written back (the CDC goes in last).</summary>
    Private Function Enviado(tabla As String, clave As String, codigo As Integer) As Boolean
        ' String.Equals(Object) returns False for Nothing or DBNull, so a missing row, a null flag
        ' or a still-null CDC all count as not sent.
        Return "true".Equals(bd.Valor("SELECT MIFACTURA_OK FROM " & tabla & " WHERE " & clave & " = " & codigo & " AND CDC IS NOT NULL"))
    End Function

    ''' <summary>CDC, signed XML and KuDE as the service returned them, stored on the document.</summary>
    Private Sub AssertDevuelto(tabla As String, clave As String, codigo As Integer)
        ' The shared FROM/WHERE tail, so every SELECT below reads the same document row.
        Dim w As String = " FROM " & tabla & " WHERE " & clave & " = " & codigo
        Dim cdc As String = bd.Valor("SELECT CDC" & w)
        ' A CDC of exactly 44 digits.
        Assert.Matches("^\d{44}$", cdc)
        ' XML_FIRMADO is stored as Base64 of UTF-8 text, so it is decoded before searching it.
        Dim firmado As String = Encoding.UTF8.GetString(Convert.FromBase64String(bd.Valor("SELECT XML_FIRMADO" & w)))
        ' The signed XML's DE element must carry the stored CDC as its Id, which ties the two
        ' stored values together.
        Assert.Contains("<DE Id=""" & cdc & """", firmado)
        Assert.Contains("<Signature", firmado)
        Dim kude As Byte() = Convert.FromBase64String(bd.Valor("SELECT KUDE" & w))
        ' The first four bytes of the decoded KuDE must be the PDF header.
        Assert.StartsWith("%PDF", Encoding.ASCII.GetString(kude, 0, 4))
        ' Decoding with code page 1252 maps every byte to a character. Removing spaces lets the
        ' CDC be found even where the PDF text splits its digits.
        Assert.Contains(cdc, Encoding.GetEncoding(1252).GetString(kude).Replace(" ", ""))
        Assert.True(CLng(bd.Valor("SELECT ID_ELECTRONICA" & w)) > 0)
    End Sub

    ' ---- jobs ----

    <Fact>
    Sub ListaLosPendientesDelTipoElegidoYRefresca()
        Factura(1101)
        NotaCredito(1201, 1101)
        NotaCompra(1401)
        Dim f As IntegradorFe = Abrir()
        Try
            ' Skip(1) leaves out the first column, the check-box column that Marcar writes to cell
            ' 0.
            Assert.Equal({"TIPOMOVIMIENTO", "NUMERO", "FECHA", "CODIGO", "FECGRA"},
                         Grilla(f).Columns.Cast(Of DataGridViewColumn).Skip(1).Select(Function(c) c.Name))
            Assert.Contains("Factura 1101", Filas(f))
            ' With no type chosen yet the grid must list invoices only, whatever other pending
            ' documents exist.
            Assert.All(Filas(f), Sub(x) Assert.StartsWith("Factura ", x))
            Tipo(f, "NotaCredito")
            Assert.Contains("NotaCredito 1201", Filas(f))
            Assert.All(Filas(f), Sub(x) Assert.StartsWith("NotaCredito ", x))
            Tipo(f, "Compras")
            Assert.Contains("NotaCompra 1401", Filas(f))
            ' A new document shows after Refresh; an accepted one (MIFACTURA_OK 'true') does not.
            NotaCompra(1402)
            ' Marked as accepted after the window has loaded, so only the refresh can drop it from
            ' the list.
            bd.Ejecutar("UPDATE COMPRAS SET MIFACTURA_OK = 'true' WHERE CODCOMPRA = 1401")
            Pulsar(f, "btn_refresh_pend")
            Assert.Contains("NotaCompra 1402", Filas(f))
            Assert.DoesNotContain("NotaCompra 1401", Filas(f))
        Finally
            ' Closing in Finally keeps a failed assertion from leaving a live window behind for
            ' later tests.
            f.Close()
        End Try
    End Sub

    <Fact>
    Sub MarcarTodoMarcaYDesmarcaTodasLasFilas()
        Factura(1102)
        Factura(1103)
        Dim f As IntegradorFe = Abrir()
        Try
            ' A lambda, so each call re-reads the grid. Convert.ToBoolean turns an unset cell
            ' (Nothing) into False.
            Dim marcas = Function() Grilla(f).Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) Convert.ToBoolean(r.Cells(0).Value)).ToList()
            Pulsar(f, "btnMarcarTodoPendResp")
            ' At least two rather than exactly two, because pending documents from other tests
            ' sharing the database can also be listed.
            Assert.True(marcas().Count >= 2)
            Assert.All(marcas(), Sub(m) Assert.True(m))
            ' The button's caption flips to show the next action, and the second click must
            ' restore it.
            Assert.Equal("Desmarcar Todo", Ctl(Of Button)(f, "btnMarcarTodoPendResp").Text)
            Pulsar(f, "btnMarcarTodoPendResp")
            Assert.All(marcas(), Sub(m) Assert.False(m))
            Assert.Equal("Marcar Todo", Ctl(Of Button)(f, "btnMarcarTodoPendResp").Text)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Sub EnviaLosMarcadosDeCadaTipoGuardaLaRespuestaYSalenDeLaLista()
        Factura(1111)
        NotaCredito(1211, 1111)
        NotaRemision(1311)
        NotaCompra(1411)
        Factura(1112) ' listed but not checked: stays pending
        Dim f As IntegradorFe = Abrir()
        Try
            ' Combo is the text chosen in the selector and Tipo the name used in the grid and the
            ' log. They differ only for purchases ("Compras" versus "NotaCompra").
            For Each d In {New With {.Combo = "Factura", .Tipo = "Factura", .Tabla = "VENTAS", .Clave = "CODVENTA", .Codigo = 1111},
                           New With {.Combo = "NotaCredito", .Tipo = "NotaCredito", .Tabla = "DEVOLUCION", .Clave = "CODDEVOLUCION", .Codigo = 1211},
                           New With {.Combo = "NotaRemision", .Tipo = "NotaRemision", .Tabla = "TRANFERENCIA", .Clave = "CODTRANSFERENCIA", .Codigo = 1311},
                           New With {.Combo = "Compras", .Tipo = "NotaCompra", .Tabla = "COMPRAS", .Clave = "CODCOMPRA", .Codigo = 1411}}
                ' Starting a send while the previous one is still running would not begin a new
                ' send (see UnEnvioNoEmpiezaMientrasOtroManda), so the loop waits for the button.
                Esperar(Function() Ctl(Of Button)(f, "btn_Enviar_pend_env").Enabled) ' the previous send has ended
                Tipo(f, d.Combo)
                Marcar(f, d.Codigo)
                Pulsar(f, "btn_Enviar_pend_env")
                ' Waits on the database first and the log second. The log line asserted below then
                ' belongs to a finished write-back.
                Esperar(Function() Enviado(d.Tabla, d.Clave, d.Codigo))
                Esperar(Function() Log(f).Contains("EnvioDE: " & d.Tipo & " - " & d.Codigo))
                ' The log prints the document type and its full number on one line, with the
                ' outcome on the next.
                Assert.Contains(d.Tipo & " Nº: " & Numero(d.Codigo) & vbLf & "Comprobante Enviado", Log(f))
                AssertDevuelto(d.Tabla, d.Clave, d.Codigo)
                ' Refresh is needed because the grid does not drop sent documents by itself.
                Pulsar(f, "btn_refresh_pend")
                Assert.DoesNotContain(d.Tipo & " " & d.Codigo, Filas(f))
            Next
            ' The credit note refers to the invoice's CDC.
            Dim rde As String = bd.Valor("SELECT CAST(XML_DATA AS VARCHAR(MAX)) FROM DEVOLUCION WHERE CODDEVOLUCION = 1211")
            ' Only holds because the invoice went first in the loop, giving VENTAS a CDC before
            ' the credit note's XML was built.
            Assert.Contains("<dCdCDERef>" & CStr(bd.Valor("SELECT CDC FROM VENTAS WHERE CODVENTA = 1111")) & "</dCdCDERef>", rde)
            Tipo(f, "Factura")
            Assert.Contains("Factura 1112", Filas(f))
            ' The unchecked invoice must have stayed untouched through four sends.
            Assert.False(Enviado("VENTAS", "CODVENTA", 1112))
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Sub UnComprobanteYaAprobadoSoloGuardaLoQueDevuelveElServicio()
        ' codventa 0 gives a credit note tied to no invoice.
        NotaCredito(1221, 0)
        Dim f As IntegradorFe = Abrir()
        Try
            Tipo(f, "NotaCredito")
            Marcar(f, 1221)
            Pulsar(f, "btn_Enviar_pend_env")
            Esperar(Function() Enviado("DEVOLUCION", "CODDEVOLUCION", 1221))
            Esperar(Function() Log(f).Contains("EnvioDE: NotaCredito - 1221"))
            Dim cdc As String = bd.Valor("SELECT CDC FROM DEVOLUCION WHERE CODDEVOLUCION = 1221")
            ' The answer was lost here: the service has it (APROBADO), the database does not.
            bd.Ejecutar("UPDATE DEVOLUCION SET MIFACTURA_OK = NULL, CDC = NULL, KUDE = NULL, XML_FIRMADO = NULL, ID_ELECTRONICA = NULL WHERE CODDEVOLUCION = 1221")
            ' Clearing the log here means the "Comprobante Aprobado" awaited below can only come
            ' from the second send.
            Pulsar(f, "btnlimpiarenvio")
            Esperar(Function() Ctl(Of Button)(f, "btn_Enviar_pend_env").Enabled) ' the first send has ended
            Pulsar(f, "btn_refresh_pend")
            Marcar(f, 1221)
            Pulsar(f, "btn_Enviar_pend_env")
            Esperar(Function() Enviado("DEVOLUCION", "CODDEVOLUCION", 1221))
            ' Waiting on the database alone is not enough, because the log line is written
            ' separately from the write-back.
            Esperar(Function() Log(f).Contains("Comprobante Aprobado"))
            Assert.Contains("Respuesta API", Log(f))
            ' The CDC restored from the service's answer must equal the one stored after the first
            ' send.
            Assert.Equal(cdc, bd.Valor("SELECT CDC FROM DEVOLUCION WHERE CODDEVOLUCION = 1221"))
            AssertDevuelto("DEVOLUCION", "CODDEVOLUCION", 1221)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Sub UnComprobanteRechazadoMuestraElErrorQuedaPendienteYSeRegistra()
        Factura(1121)
        ' The service rejects this RUC. The expected message names the issuer as not enabled for
        ' electronic invoicing.
        bd.Ejecutar("UPDATE EMPRESA SET RUCCONTRIBUYENTE = '1234567-9' WHERE CODEMPRESA = 1")
        Dim f As IntegradorFe = Abrir()
        Try
            Marcar(f, 1121)
            Pulsar(f, "btn_Enviar_pend_env")
            Esperar(Function() Log(f).Contains("EnvioDE: Factura - 1121"))
            Assert.Contains("Factura Nº: " & Numero(1121) & vbLf & "Error al enviar el Comprobante", Log(f))
            ' The rejection text is also stored in LOG_FAC_ELECTRONICA, in the row the test reads
            ' for this document code and CODTIPOMOV 2.
            Assert.Contains("no está habilitado como facturador electrónico",
                            CStr(bd.Valor("SELECT DESCRIPCION FROM LOG_FAC_ELECTRONICA WHERE CODIGO = 1121 AND CODTIPOMOV = 2")))
            Assert.False(Enviado("VENTAS", "CODVENTA", 1121))
            Pulsar(f, "btn_refresh_pend")
            Assert.Contains("Factura 1121", Filas(f))
        Finally
            f.Close()
            ' Restored in Finally because the other tests send as company 1 with its usual RUC.
            bd.Ejecutar("UPDATE EMPRESA SET RUCCONTRIBUYENTE = '80000001-3' WHERE CODEMPRESA = 1")
        End Try
    End Sub

    <Fact>
    Sub CadaFilaDelRegistroDiceComoTermino()
        ' The short number "00100" makes sending this row throw. It sorts ahead of 1141, so the
        ' error comes first in the batch.
        Factura(1140, "00100") ' malformed number, listed ahead of 1141
        Factura(1141)
        ' A well-formed 14-character number that the service still refuses, as the later log
        ' assertions show.
        Factura(1142, "00100100001142")
        Dim f As IntegradorFe = Abrir()
        Try
            ' A row that throws shows its error in a box and the batch goes on with the next row.
            Using avisos As New Dialogos
                Marcar(f, 1140)
                Marcar(f, 1141)
                Pulsar(f, "btn_Enviar_pend_env")
                ' Reaching 1141 shows the batch carried on after the row that threw.
                Esperar(Function() Enviado("VENTAS", "CODVENTA", 1141))
                ' Assert.Single fails if no box appeared or more than one did, and returns the
                ' text of the one seen.
                Assert.StartsWith("FacturacionElectronica: Index and length", Assert.Single(avisos.Vistos))
            End Using
            Esperar(Function() Log(f).Contains("EnvioDE: Factura - 1141"))
            ' Only the flag is cleared and the CDC is kept. The service already holds this invoice
            ' as approved, and the refresh lists it again.
            bd.Ejecutar("UPDATE VENTAS SET MIFACTURA_OK = NULL WHERE CODVENTA = 1141")
            Pulsar(f, "btnlimpiarenvio")
            Pulsar(f, "btn_refresh_pend")
            ' Waited after the refresh so that Marcar finds the reloaded rows, and so that no send
            ' is still running when the next click comes.
            Esperar(Function() Ctl(Of Button)(f, "btn_Enviar_pend_env").Enabled) ' the first send has ended
            ' One batch: 1141 is already approved by the service, 1142 cannot be sent.
            Marcar(f, 1141)
            Marcar(f, 1142)
            Pulsar(f, "btn_Enviar_pend_env")
            Esperar(Function() Log(f).Contains("EnvioDE: Factura - 1142"))
            ' Searching for the end marker only after the 1142 entry makes the wait cover the
            ' second batch's finish, not the first batch's.
            Esperar(Function() Log(f).IndexOf("<- Finalizando", Log(f).IndexOf("EnvioDE: Factura - 1142")) > 0)
            ' Splits the log at the 1142 entry, so each half can be checked for its own outcome.
            Dim primera As String = Log(f).Substring(0, Log(f).IndexOf("EnvioDE: Factura - 1142"))
            Dim segunda As String = Log(f).Substring(Log(f).IndexOf("EnvioDE: Factura - 1142"))
            Assert.Contains("Respuesta API" & vbLf & "Comprobante Aprobado", primera)
            Assert.Contains("Error al enviar el Comprobante" & vbLf & "<- Finalizando", segunda)
            ' Keeps an approval from 1141 from being counted as a result for 1142.
            Assert.DoesNotContain("Aprobado", segunda)
        Finally
            f.Close()
            ' Removed in Finally because the malformed invoice is never sent and would otherwise
            ' stay pending for later tests.
            bd.Ejecutar("DELETE FROM VENTAS WHERE CODVENTA = 1140")
        End Try
    End Sub

    <Fact>
    Sub UnEnvioNoEmpiezaMientrasOtroManda()
        Factura(1151)
        Factura(1152)
        Dim f As IntegradorFe = Abrir()
        ' Every dialog that appears is answered Yes. That covers the confirmation the timed-run
        ' buttons may raise.
        Dim avisos As New Dialogos(Sub(caja) caja.DialogResult = DialogResult.Yes)
        Dim boton As Button = Ctl(Of Button)(f, "btn_Enviar_pend_env")
        Try
            ' Two clicks in a row, then a click while the timed run sends.
            Marcar(f, 1151)
            ' Two clicks in a row. The second must not start a second send of 1151.
            boton.PerformClick()
            boton.PerformClick()
            ' Also waits for the button, so the timed run starts only after the manual send has
            ' ended.
            Esperar(Function() Enviado("VENTAS", "CODVENTA", 1151) AndAlso boton.Enabled)
            Pulsar(f, "btniniciarprocesos")
            Marcar(f, 1152)
            ' Clicked while the timed run may be sending. 1152 must still go out once and only
            ' once.
            boton.PerformClick()
            Esperar(Function() Enviado("VENTAS", "CODVENTA", 1152))
            Pulsar(f, "btndetenerprocesos")
            ' Waiting for the button means stopping has let any running send finish.
            Esperar(Function() boton.Enabled)
            ' Two more seconds of message pumping give a duplicate send time to show up in the log
            ' before it is counted.
            Dim hasta As Date = Now.AddSeconds(2)
            Do While Now < hasta
                Application.DoEvents()
                Thread.Sleep(50)
            Loop
            ' The trailing \n matches only the exact entry line, because the log was normalised to
            ' vbLf.
            Assert.Single(Text.RegularExpressions.Regex.Matches(Log(f), "EnvioDE: Factura - 1151\n"))
            Assert.Single(Text.RegularExpressions.Regex.Matches(Log(f), "EnvioDE: Factura - 1152\n"))
        Finally
            f.Close()
            avisos.Dispose()
        End Try
    End Sub

    <Fact>
    Sub ElEnvioProgramadoMandaTodosLosPendientesCadaPeriodoHastaDetenerlo()
        ' The malformed invoice goes first in each timed run and raises a box every period. The
        ' handler above closes each one.
        Factura(1130, "00100") ' malformed number, sent first: its box is answered every period
        NotaRemision(1321)
        NotaCompra(1421)
        Dim f As IntegradorFe = Abrir()
        ' Answers Yes to the start and stop questions (modal Metro Yes/No boxes) and closes the error boxes.
        Dim avisos As New Dialogos(Sub(caja) caja.DialogResult = DialogResult.Yes)
        Try
            Pulsar(f, "btniniciarprocesos")
            ' While the timed run is active, only the stop button is enabled.
            Assert.False(Ctl(Of Button)(f, "btniniciarprocesos").Enabled)
            Assert.True(Ctl(Of Button)(f, "btndetenerprocesos").Enabled)
            ' Whatever type the grid shows, the timed run sends every pending document.
            Esperar(Function() Enviado("TRANFERENCIA", "CODTRANSFERENCIA", 1321) AndAlso Enviado("COMPRAS", "CODCOMPRA", 1421))
            AssertDevuelto("COMPRAS", "CODCOMPRA", 1421)
            ' A document recorded after the first run goes with the next one, a period later.
            Factura(1131)
            Esperar(Function() Enviado("VENTAS", "CODVENTA", 1131))
            Pulsar(f, "btndetenerprocesos")
            Assert.True(Ctl(Of Button)(f, "btniniciarprocesos").Enabled)
            ' Stopping writes the end marker to the log.
            Assert.Contains("<- Finalizando Proceso de Envio ->", Log(f))
            ' Stopped: nothing more is sent.
            Factura(1132)
            Thread.Sleep(500)
            ' Five seconds spans more than one 3000 ms period, so a timer still running would have
            ' sent 1132 within this window.
            Dim hasta As Date = Now.AddSeconds(5)
            Do While Now < hasta
                Application.DoEvents()
                Thread.Sleep(50)
            Loop
            Assert.False(Enviado("VENTAS", "CODVENTA", 1132))
            ' Assert.Contains with a predicate passes if at least one box started with that text.
            Assert.Contains(avisos.Vistos, Function(v) v.StartsWith("FacturacionElectronica: Index and length"))
        Finally
            f.Close()
            avisos.Dispose()
            ' The malformed invoice can never be sent, so it is removed to keep it off later
            ' tests' lists.
            bd.Ejecutar("DELETE FROM VENTAS WHERE CODVENTA = 1130")
        End Try
    End Sub

    <Fact>
    Sub LaEscobaLimpiaElRegistro()
        Dim f As IntegradorFe = Abrir()
        Try
            ' Clicking send with no row checked still writes the start marker, which gives the
            ' clear button something to remove.
            Pulsar(f, "btn_Enviar_pend_env")
            Assert.Contains("<- Iniciando Proceso de Envio ->", Log(f))
            Pulsar(f, "btnlimpiarenvio")
            ' The clear button must leave the log box empty.
            Assert.Equal("", Log(f))
        Finally
            f.Close()
        End Try
    End Sub
End Class
