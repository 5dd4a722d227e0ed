' Loads electronic documents that are still pending (sales invoices, credit notes, remission notes
' and purchase notes) into a grid and submits them through ProcesarLotePorFactura. It sends either
' every pending row on a timer or only the rows the user ticks. Each row goes through the same
' steps: read its timbrado and number from its source table, ask ConsultaEstadoFactura for its
' current state, then either regenerate its XML with a stored procedure and resubmit, or copy the
' returned KUDE, CDC, signed XML and ID back into the source row with UpdateTransfElectronica. The
' batches run on pool threads and reach the log box only through BeginInvoke, while
' isProcessRunning keeps a timer pass and a manual send from running together. Most helpers share
' the connection, command, reader, SQL text and URL fields, so those values only mean something
' inside the call that set them.
Imports System.Data.SqlClient
Imports System.Threading
Imports MiFacturaServices

Public Class IntegradorFe
    ''' <summary>
    ''' Movement codes that select the table, key column and stored procedure in
    ''' UpdateTransfElectronica and RegenerarXML, which handle only 1 to 4 (remission, sale,
    ''' purchase, return). The batch loops pick the code from the row's TIPOMOVIMIENTO text and pass
    ''' the same number on to ProcesarLotePorFactura.
    ''' </summary>
    Public Const codigoMovNotaRemision As Short = 1
    Public Const codigoMovVenta As Short = 2
    Public Const codigoMovcompra As Short = 3
    Public Const codigoMovDev As Short = 4
    Public Const codigoMovAnuVenta As Short = 5
    Public Const codigoMovAnuRemi As Short = 6
    Public Const codigoMovAnuNC As Short = 7
    Public Const codigoMovAnuAuto As Short = 8
    ''' <summary>
    ''' The batch loops set this for each row from that row's source table just before the state
    ''' query, which reads it. reenvioventa uses it without setting it, so it must already hold the
    ''' timbrado of the sale being resent.
    ''' </summary>
    Public Nrotimbrado As String
    ''' <summary>
    ''' Each batch entry point replaces this before its loop starts. The stop button cancels the
    ''' current one, and the loops only look at its token at the top of each row.
    ''' </summary>
    Dim cts As CancellationTokenSource
    ''' <summary>
    ''' Starts as VENTASCONFIG.FAC_URL from the constructor. During each row it is overwritten with
    ''' FAC_URL3 for the state query and then with FAC_URL before a resubmission, so after any row
    ''' it holds whichever of the two was read last.
    ''' </summary>
    Dim URL_FAC As String
    Dim URL_FAC_CONSUL As String
    Public CorrerProceso As Boolean
    ''' <summary>
    ''' Counts consecutive failed first-time submissions in reenvioventa. A success resets it to 0,
    ''' and reaching 3 resets it and asks the user about printing a delivery note, so the question
    ''' appears after every third failure in a row.
    ''' </summary>
    Public reintentoEnvios As Integer
    Public iterador As Integer
    Public intervalo As Integer
    ''' <summary>
    ''' The connection, command, reader and transaction fields below are shared by all the database
    ''' helpers. Each helper reassigns the ones it uses on entry, so their values only describe the
    ''' call in progress, and two helpers must not run at the same time.
    ''' </summary>
    Dim ser As BD.ABD
    Dim sqlc As SqlConnection
    Dim cnn As SqlConnection
    ''' <summary>
    ''' The transactional *22 helpers reuse this command rather than creating one, so an earlier
    ''' helper must have assigned it. They only change its Connection, Transaction, text and
    ''' parameters.
    ''' </summary>
    Dim cmd As SqlCommand
    Dim dr As SqlDataReader
    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' Statement text shared by the helpers. RegenerarXML and RegenerarXML22 set it only inside
    ''' their Select, so a code matching no Case runs whatever text the previous helper left here.
    ''' </summary>
    Dim sql As String
    Public MovimientoFactura As String
    Public MovimientoNotaCredito As String
    Public MovimientoRemision As String
    Public funcion As Funcion.Funcion
    Public sistema As Funcion.Sistema
    ''' <summary>
    ''' True until IntegradorFe_Load finishes. While it is True, loading the grid adds the checkbox
    ''' column and the combo's SelectedIndexChanged does not trigger a refresh. After Load it stays
    ''' False, so later reloads keep the single checkbox column at index 0.
    ''' </summary>
    Dim Instanciacion As Boolean = True
    Dim procesos As New ProcesosFe
    ''' <summary>
    ''' Chooses the pending-documents query in the grid loaders: TipoBase.ms uses the _F queries,
    ''' any other value the _OR ones. Load sets it to ms.
    ''' </summary>
    Dim tipoBase As Fn.Utils.TipoBase
    ''' <summary>
    ''' Remembers what the mark-all button did last. False means the next click ticks every row;
    ''' True means the next click clears them.
    ''' </summary>
    Dim AuxBooleanResp As Boolean
    Dim iteradorxd As Integer
    Dim ws As MiFacturaServices.Ws
    ''' <summary>
    ''' Every single-value read in the send paths goes through its Descripcion_Tabla: timbrado,
    ''' stored document number and the two service URLs, each given as column, table, key column and
    ''' key value.
    ''' </summary>
    Dim sentFuncion As New Funcion.Funcion
    Dim integradorActual As IntegradorFe
    ''' <summary>
    ''' Every state query first replaces this with an instance built from the current URL_FAC, so
    ''' the instance created here is not the one the queries use.
    ''' </summary>
    Dim ConsultaFactura As New ReEnvio_ReConsulta(URL_FAC_CONSUL)
    ''' <summary>
    ''' Keeps runs from overlapping: a timed run and the manual send both check and set it.
    ''' </summary>
    Dim isProcessRunning As Boolean = False
    ''' <summary>
    ''' Counts calls into the batch loops and is written to the console at the start of each. It is
    ''' never reset.
    ''' </summary>
    Dim veces As Integer = 0

    ''' <summary>
    ''' Reads VENTASCONFIG.FAC_URL immediately, so the database must be reachable when the form is
    ''' constructed. InitializeComponent runs first so the designer controls exist before anything
    ''' else touches them.
    ''' </summary>
    Public Sub New(intervalo As Integer)

        InitializeComponent()
        Me.intervalo = intervalo
        CorrerProceso = False
        iterador = 0
        funcion = New Funcion.Funcion
        MovimientoFactura = "Factura"
        MovimientoNotaCredito = "NotaCredito"
        MovimientoRemision = "NotaRemision"
        MovimientoRemision = "NotaCompra"
        MovimientoRemision = "Todos"
        URL_FAC = funcion.ExecuteScalar("SELECT FAC_URL FROM VENTASCONFIG")
    End Sub

    ''' <summary>
    ''' Order matters here. The combo is bound first, so its Text already holds the first item,
    ''' "Factura", when cargarPendientesDeEnvio filters the grid by it. Instanciacion is cleared
    ''' only afterwards, so that first load adds the checkbox column exactly once.
    ''' </summary>
    Private Sub IntegradorFe_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        tipoBase = Fn.Utils.TipoBase.ms
        ' Binding the list can raise SelectedIndexChanged. Because Instanciacion is still True,
        ' that handler does not click refresh during load.
        cbTipoComprobante_env.DataSource = CargarCbComprobantes()
        cargarPendientesDeEnvio()
        Instanciacion = False
        Me.btniniciarprocesos.Enabled = True
        Me.btndetenerprocesos.Enabled = False
        iteradorxd = 0
        'Envio Automático
        TimerProceso.Interval = 10000 'Milisegundos
        MetroLink4.Text = funcion.ExecuteScalar("SELECT NOMCONTRIBUYENTE FROM EMPRESA")
    End Sub

    ''' <summary>
    ''' Items of the document-type combo. The selected text is trimmed and passed as the filter to
    ''' the pending-documents query, so each item must be a value that query recognises.
    ''' </summary>
    Public Function CargarCbComprobantes() As List(Of String)
        Dim combo As New List(Of String)
        combo.Add("Factura")
        combo.Add("NotaCredito")
        combo.Add("NotaRemision")
        combo.Add("Compras")
        Return combo
    End Function

    ''' <summary>
    ''' Runs one pass at once, then starts the timer so that later passes come from
    ''' TimerProceso_Tick. ejecucion returns as soon as its background task is queued, so the timer
    ''' can tick while the first pass is still running; those ticks return immediately because
    ''' isProcessRunning is set.
    ''' </summary>
    Public Sub IniciarProceso()
        ejecucion()

        ' The configured period becomes the timer interval in milliseconds, so a period of 60000
        ' means one pass attempt per minute.
        TimerProceso.Interval = Fn.Utils.ReadJsonConfig_periodo()
        TimerProceso.Start()
    End Sub

    ''' <summary>
    ''' Resends a single sale, given its CODVENTA key, on the calling thread. It first asks the
    ''' state service (FAC_URL3) about the sale, then branches. Rejected states regenerate the XML
    ''' and resubmit through FAC_URL. INGRESADO and APROBADO copy the service's data into VENTAS.
    ''' Any other state only shows a message. A Resultado of "0" regenerates and submits while
    ''' counting failures in reintentoEnvios. Every call into the services blocks through .Result.
    ''' </summary>
    Private Sub reenvioventa(numventa As String)
        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
        ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
        Dim RespuestaApi As Boolean
        Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMVENTA", "VENTAS", "CODVENTA", numventa, 1)
        ' NUMVENTA is cut at fixed positions: 3 characters for Establecimiento1, 3 for Punto1 and
        ' 7 for Ndven, so "0010020000123" gives "001", "002" and "0000123". A value shorter than
        ' 13 characters makes Substring throw ArgumentOutOfRangeException, which this method does
        ' not catch.
        Dim Establecimiento1 As String = numerito.Substring(0, 3)
        Dim Punto1 As String = numerito.Substring(3, 3)
        Dim Ndven As String = numerito.Substring(6, 7)
        Dim ConsultaRespuesta As ReEnvio_ReConsulta
        ' The last argument is the query type: 1 here for sales. The batch loops pass 5 for
        ' DEVOLUCION, 7 for TRANFERENCIA and 4 for COMPRAS documents.
        ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 1)
        ' A Resultado other than "0" means a state came back, and EstadoProceso decides the
        ' action. "0" goes to the Else branch at the end.
        If ConsultaRespuesta.Resultado <> "0" Then
            If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                RegenerarXML(numventa, 1, 1)
                URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                ws = New MiFacturaServices.Ws(URL_FAC)
                Dim ErrorLote As String = ""
                ' .Result blocks this thread until the submission finishes, and an exception
                ' inside that task surfaces here wrapped in an AggregateException. ErrorLote goes
                ' in as the second argument, in the place where the batch loops pass the
                ' configured Kude code.
                RespuestaApi = ws.ProcesarLotePorFactura(numventa, ErrorLote, 1, codigoMovVenta, URL_FAC).Result
                If RespuestaApi Then
                End If
            ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                RegenerarXML(numventa, 1, 1)
                URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                ws = New MiFacturaServices.Ws(URL_FAC)
                Dim ErrorLote As String = ""
                RespuestaApi = ws.ProcesarLotePorFactura(numventa, ErrorLote, 1, codigoMovVenta, URL_FAC).Result
                If RespuestaApi Then
                End If
            ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                ' Val turns the key text into a number from its leading digits, so "150" gives
                ' 150. CLng throws if ID_ELECTRONICA is not numeric. Nothing is resubmitted in
                ' these two states.
                UpdateTransfElectronica(Val(numventa), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, codigoMovVenta)
            ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                UpdateTransfElectronica(Val(numventa), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, codigoMovVenta)
            Else
                ' Any other EstadoProceso only informs the user; the sale is neither regenerated
                ' nor sent.
                MsgBox("El comprobante cuenta con estado: " & ConsultaRespuesta.EstadoProceso & vbNewLine & "Ya no puede ser reingresado")
            End If
        Else
            RegenerarXML(numventa, 1, 1)
            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
            ws = New MiFacturaServices.Ws(URL_FAC)
            Dim ErrorLote As String = ""
            ' Submission when Resultado is "0". Its outcome feeds reintentoEnvios: failures on
            ' three consecutive calls move it to 1, 2 and then 3, and the third call shows the
            ' Yes/No question, whereas a success on the second call would have reset it to 0.
            RespuestaApi = ws.ProcesarLotePorFactura(numventa, ErrorLote, 1, codigoMovVenta, URL_FAC).Result
            If RespuestaApi Then
                reintentoEnvios = 0
            Else
                reintentoEnvios += 1
            End If
            ' The counter is cleared before asking, so the next question needs three new failures
            ' in a row.
            If reintentoEnvios = 3 Then
                reintentoEnvios = 0
                Dim nvo As DialogResult
                nvo = MessageBox.Show("No se encuentra conexion en este momento, ¿Desea imprimir una Nota de Entrega de Mercaderías?", "Impresión de Comprobantes", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If nvo = DialogResult.Yes Then

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the service's result into the source row of a remission, sale, purchase or return,
    ''' chosen by codmov. It marks MIFACTURA_OK true, always for CODEMPRESA 1. It opens its own
    ''' connection through ser, runs the UPDATE through a reader, and reports True only when the
    ''' first result row has a Codigo greater than 0. The loops and reenvioventa ignore that result.
    ''' </summary>
    Public Function UpdateTransfElectronica(codtransf As Long, kude As String, idelectronica As Long, cdc As String, xmlfirmado As String, codmov As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        Dim tabla As String
        Dim IDENTIFICADOR As String
        ' Codes other than 1 to 4 leave tabla and IDENTIFICADOR as Nothing, so the statement has
        ' no table name and the server rejects it. That exception leaves this method, because the
        ' outer Try has no Catch.
        Select Case codmov
            Case codigoMovNotaRemision
                tabla = "TRANFERENCIA"
                IDENTIFICADOR = "CODTRANSFERENCIA"
            Case codigoMovVenta
                tabla = "VENTAS"
                IDENTIFICADOR = "CODVENTA"
            Case codigoMovcompra
                tabla = "COMPRAS"
                IDENTIFICADOR = "CODCOMPRA"
            Case codigoMovDev
                tabla = "DEVOLUCION"
                IDENTIFICADOR = "CODDEVOLUCION"
        End Select

        ' Numeric values are concatenated into the text, and the three text values go in as
        ' parameters. For codmov 2, codtransf 150 and idelectronica 987 the text reads UPDATE
        ' VENTAS SET ID_ELECTRONICA = '987', XML_FIRMADO = @xmlfirmado, MIFACTURA_OK = 'true',
        ' KUDE = @kude, CDC = @cdc WHERE CODVENTA = 150 and CODEMPRESA = 1.
        sql = "UPDATE " & tabla & " SET ID_ELECTRONICA = '" & idelectronica & "', " &
              "XML_FIRMADO = @xmlfirmado , MIFACTURA_OK = 'true' " & vbNewLine &
              ", KUDE = @kude, CDC = @cdc" & vbNewLine &
              "WHERE " & IDENTIFICADOR & " = " & codtransf & " and CODEMPRESA = 1 "
        Try
            cmd = New SqlCommand(sql, cnn)
            ' If(x, "") turns a Nothing argument into an empty string, so a missing value is
            ' written to the column as "" instead of leaving the parameter without a value.
            cmd.Parameters.AddWithValue("@xmlfirmado", If(xmlfirmado, ""))
            cmd.Parameters.AddWithValue("@kude", If(kude, ""))
            cmd.Parameters.AddWithValue("@cdc", If(cdc, ""))
            ' ExecuteReader runs the UPDATE itself, so the row is changed whether or not a result
            ' row follows.
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' If there is no result row, or it has no Codigo column, reading it throws. The
                ' empty Catch swallows that, and the function falls through to its default of
                ' False even though the update ran. The Finally closes the reader and hands the
                ' connection to ser.Cerrar.
                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same update as UpdateTransfElectronica, but inside a named ReadCommitted transaction on sqlc
    ''' and run with ExecuteNonQuery, so success means True after Commit rather than a value read
    ''' back. On failure it rolls back, shows the exception text and returns False. The connection
    ''' goes to ser.Cerrar in every case.
    ''' </summary>
    Public Function UpdateTransfElectronica22(codtransf As Long, kude As String, idelectronica As Long, cdc As String, xmlfirmado As String, codmov As Long) As Boolean
        Dim tabla As String
        Dim IDENTIFICADOR As String
        ' Relies on ser and cmd already holding instances from an earlier helper, since this
        ' method creates neither.
        ser.Abrir(sqlc)
        ' The name given here is the one the Rollback below passes, so the two must stay
        ' identical.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "UpdateReenvioElectronica")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Select Case codmov
            Case codigoMovNotaRemision
                tabla = "TRANFERENCIA"
                IDENTIFICADOR = "CODTRANSFERENCIA"
            Case codigoMovVenta
                tabla = "VENTAS"
                IDENTIFICADOR = "CODVENTA"
            Case codigoMovcompra
                tabla = "COMPRAS"
                IDENTIFICADOR = "CODCOMPRA"
            Case codigoMovDev
                tabla = "DEVOLUCION"
                IDENTIFICADOR = "CODDEVOLUCION"
        End Select

        Try
            sql = "UPDATE " & tabla & " SET ID_ELECTRONICA = '" & idelectronica & "', " &
                  "XML_FIRMADO = @xmlfirmado , MIFACTURA_OK = 'true' " & vbNewLine &
                  ", KUDE = @kude, CDC = @cdc" & vbNewLine &
                  "WHERE " & IDENTIFICADOR & " = " & codtransf & " and CODEMPRESA = 1 "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@xmlfirmado", If(xmlfirmado, ""))
            cmd.Parameters.AddWithValue("@kude", If(kude, ""))
            cmd.Parameters.AddWithValue("@cdc", If(cdc, ""))
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' If Rollback itself raises a SqlException while the transaction still has a
            ' connection, False is returned with no message. After a successful rollback, or when
            ' the transaction has lost its connection, the message box is shown before returning
            ' False.
            Try
                myTrans.Rollback("UpdateReenvioElectronica")
            Catch exx As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox("Error al actualizar los datos de " & tabla & vbNewLine & ex.ToString, vbInformation, "Facturacion Electronica")
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Transactional variant of RegenerarXML with its own numbering: 2 runs SP_FACTURA_GUARDA_XML,
    ''' 5 SP_NOTACREDITO_GUARDA_XML, 7 SP_TRANSFERENCIA_GUARDA_XML and 4 SP_AUTOFACTURA_GUARDA_XML.
    ''' It commits on success and rolls back on any exception, returning False. Like
    ''' UpdateTransfElectronica22, it needs cmd to exist already.
    ''' </summary>
    Public Function RegenerarXML22(codigo As Long, codempresa As Long, comprobante As Long) As Boolean
        ser = New BD.ABD
        sqlc = ser.Abrir()
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "RegenerarXMLVentas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            Select Case comprobante
                Case 2
                    sql = " EXEC dbo.SP_FACTURA_GUARDA_XML " & codigo & " "
                Case 5
                    sql = " EXEC dbo.SP_NOTACREDITO_GUARDA_XML " & codigo & " "
                Case 7
                    sql = " EXEC dbo.SP_TRANSFERENCIA_GUARDA_XML " & codigo & " "
                Case 4
                    sql = " EXEC dbo.SP_AUTOFACTURA_GUARDA_XML " & codigo & " "
            End Select
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("RegenerarXMLVentas")
            Catch exx As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a document's stored XML by running the stored procedure for its movement code, with
    ''' codigo as the only argument; comprobante 2 and codigo 150 give EXEC
    ''' dbo.SP_FACTURA_GUARDA_XML 150. The batch loops call it right before a resubmission and
    ''' ignore its Boolean, so the submission goes ahead even when this reports False.
    ''' </summary>
    Public Function RegenerarXML(codigo As Long, codempresa As Long, comprobante As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        ' Only the movement codes 1 to 4 set the statement. Any other code leaves sql as the
        ' previous helper built it, and that text is what runs.
        Select Case comprobante
            Case codigoMovVenta
                sql = " EXEC dbo.SP_FACTURA_GUARDA_XML " & codigo & " "
            Case codigoMovDev
                sql = " EXEC dbo.SP_NOTACREDITO_GUARDA_XML " & codigo & " "
            Case codigoMovNotaRemision
                sql = " EXEC dbo.SP_TRANSFERENCIA_GUARDA_XML " & codigo & " "
            Case codigoMovcompra
                sql = " EXEC dbo.SP_AUTOFACTURA_GUARDA_XML " & codigo & " "
        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            ' The procedure's first result row decides the result: a Codigo greater than 0 gives
            ' True. With no row or no Codigo column the read throws, the empty Catch swallows it
            ' and False is returned, although the procedure has still run.
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Looks up SISTEMAS by description within one company and returns True when the first match
    ''' has a CODSISTEMAS above 0. No match makes Read return False and the column read throw, which
    ''' the empty Catch turns into False.
    ''' </summary>
    Public Function SistemasExiste(Nombre_Del_Sistema_A_Buscar As String, Codigo_De_Empresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = "SELECT CODSISTEMAS AS CODIGO FROM SISTEMAS " &
              "WHERE Dessistemas Like(@nombre) AND CODEMPRESA = " & Codigo_De_Empresa & " "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@nombre", If(Nombre_Del_Sistema_A_Buscar, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Every tick starts a pass through ejecucion, which returns at once while a previous pass or a
    ''' manual send is running, so ticks never queue extra passes.
    ''' </summary>
    Private Sub TimerProceso_Tick(sender As System.Object, e As System.EventArgs) Handles TimerProceso.Tick
        ejecucion()

    End Sub

    ''' <summary>
    ''' Writes one line to LOGENVIO directly, so it must be called on the UI thread.
    ''' </summary>
    Public Sub ProcesoEnvio(resultado As Boolean, codigo As String)
        Dim textoLogEnvio As String = "<- Envio de Comprobante Nº->" & " " & codigo
        AgregarTextoLog(LOGENVIO, textoLogEnvio)

    End Sub

    ''' <summary>
    ''' After confirmation it logs, swaps which button is enabled and starts the first pass, which
    ''' also starts the timer.
    ''' </summary>
    Private Sub btniniciarprocesos_Click(sender As System.Object, e As System.EventArgs) Handles btniniciarprocesos.Click

        Dim result As DialogResult = MetroFramework.MetroMessageBox.Show(Me, "¿Desea Iniciar El Proceso De Envio Masivo?", "Integrador Facturación Electrónica", MessageBoxButtons.YesNo, MessageBoxIcon.Stop, 160)
        If result = DialogResult.Yes Then
            Dim textoLogEnvio As String = "<- Iniciando Proceso de Envio ->"
            AgregarTextoLog(LOGENVIO, textoLogEnvio)
            Me.btniniciarprocesos.Enabled = False
            Me.btndetenerprocesos.Enabled = True
            IniciarProceso()
        End If
    End Sub

    ''' <summary>
    ''' Touches the control directly, so it is only for callers on the UI thread. The background
    ''' loops reach the log through agregarLog with BeginInvoke instead.
    ''' </summary>
    Private Sub AgregarTextoLog(textbox As TextBox, texto As String)
        textbox.AppendText(Environment.NewLine & texto) ' Agrega el texto en una nueva línea si ya hay contenido
        textbox.SelectionStart = textbox.Text.Length ' Mueve el cursor al final del texto
        textbox.ScrollToCaret() ' Hace el scroll automático al final
    End Sub

    ''' <summary>
    ''' Stopping the timer prevents new passes. Cancelling the token stops a running batch only at
    ''' the start of its next row, so the row in progress still finishes, and isProcessRunning
    ''' clears only when that task ends.
    ''' </summary>
    Private Sub btndetenerprocesos_Click(sender As System.Object, e As System.EventArgs) Handles btndetenerprocesos.Click
        Dim result As DialogResult = MetroFramework.MetroMessageBox.Show(Me, "¿Desea Detener El Proceso De Envio Masivo?", "Integrador Facturación Electrónica", MessageBoxButtons.YesNo, MessageBoxIcon.Stop, 160)
        If result = DialogResult.Yes Then
            TimerProceso.Stop()
            iterador = 0
            Dim textoLogEnvio As String = "<- Finalizando Proceso de Envio ->"
            AgregarTextoLog(LOGENVIO, textoLogEnvio)
            Me.btniniciarprocesos.Enabled = True
            Me.btndetenerprocesos.Enabled = False
            cts.Cancel()
        End If
    End Sub

    ''' <summary>
    ''' Clearing Text also raises LOGENVIO_TextChanged, which puts the caret at the now empty end.
    ''' </summary>
    Private Sub btnlimpiarenvio_Click(sender As System.Object, e As System.EventArgs) Handles btnlimpiarenvio.Click
        LOGENVIO.Text = ""
    End Sub

    Private Sub LOGCONSULTA_TextChanged(sender As System.Object, e As System.EventArgs)
    End Sub

    Private Sub dgvPendientesRespuesta_CellContentClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvPendientesRespuesta.CellContentClick

    End Sub

    ''' <summary>
    ''' Fills the grid with pending documents of the type chosen in the combo. The checkbox column
    ''' is added only during the first load, before the first binding, so it stays at index 0 and
    ''' every later column comes from the query. Afterwards all data columns become read-only and
    ''' are sized.
    ''' </summary>
    Public Sub cargarPendientesDeEnvio()
        If Instanciacion = True Then
            CargarCheckboxColumn(dgvPendientesRespuesta)
        End If
        ' Only tipoBase decides which query variant runs. Both variants receive the trimmed combo
        ' text and two empty strings.
        If tipoBase = Fn.Utils.TipoBase.ms Then
            dgvPendientesRespuesta.DataSource() = Fn.Consultas.GetPendientesDeEnvio_F(Me.cbTipoComprobante_env.Text.Trim, "", "")
        Else
            dgvPendientesRespuesta.DataSource() = Fn.Consultas.GetPendientesDeEnvio_OR_F(Me.cbTipoComprobante_env.Text.Trim, "", "")
        End If
        ReadOnlyDatagrid(dgvPendientesRespuesta)
        FormateoDataGrid(dgvPendientesRespuesta)
    End Sub

    Public Sub cargarPendientesDeRespuestas()
        If Me.cbTipoComprobante_env.Text = "Todos" Then
            Me.cbTipoComprobante_env.Text = ""
        End If
        If Instanciacion = True Then
            CargarCheckboxColumn(dgvPendientesRespuesta)
        End If
        If tipoBase = Fn.Utils.TipoBase.ms Then
            dgvPendientesRespuesta.DataSource() = Fn.Consultas.GetPendientesDeEnvio_F(Me.cbTipoComprobante_env.Text.Trim, "", "")
        Else
            dgvPendientesRespuesta.DataSource() = Fn.Consultas.GetPendientesDeEnvio_OR(Me.cbTipoComprobante_env.Text.Trim)
        End If
        ReadOnlyDatagrid(dgvPendientesRespuesta)
        FormateoDataGrid(dgvPendientesRespuesta)
    End Sub

    Public Sub CargarCheckboxColumn(dataGridView As DataGridView)
        Dim CheckColumn As New DataGridViewCheckBoxColumn
        CheckColumn.HeaderText = "Marca"
        CheckColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        dataGridView.Columns.Add(CheckColumn)
    End Sub

    ''' <summary>
    ''' Leaves only checkbox columns editable, so the user can tick rows but cannot change the data
    ''' that is later copied into the send list.
    ''' </summary>
    Public Sub ReadOnlyDatagrid(dataGridView As DataGridView)
        For Each col As DataGridViewColumn In dataGridView.Columns
            If Not TypeOf col Is DataGridViewCheckBoxColumn Then
                col.ReadOnly = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Besides column 0, it needs the query to return TIPOMOVIMIENTO, NUMERO, FECHA, CODIGO and
    ''' FECGRA. A missing name makes the column indexer return Nothing and the property access
    ''' throw. FECGRA is hidden from the user but is still copied by CargarSeleccionados and shown
    ''' in the log.
    ''' </summary>
    Public Sub FormateoDataGrid(dgv As DataGridView)
        'dgv.Columns(0) es el checkbox creado.
        dgv.Columns(0).Width = 30
        dgv.Columns("TIPOMOVIMIENTO").Width = 150
        dgv.Columns("NUMERO").Width = 100
        dgv.Columns("FECHA").Width = 80
        dgv.Columns("CODIGO").Width = 70
        dgv.Columns("FECGRA").Visible = False

    End Sub

    Private Sub btn_refresh_pend_Click(sender As Object, e As EventArgs)
        cargarPendientesDeRespuestas()
    End Sub

    Private Sub btnMarcarTodoPendResp_Click(sender As System.Object, e As System.EventArgs)
        If AuxBooleanResp = False Then
            MarcarDesmarcarTodo(dgvPendientesRespuesta, True)
            Me.btnMarcarTodoPendResp.Text = "Desmarcar Todo"
            AuxBooleanResp = True
        Else
            MarcarDesmarcarTodo(dgvPendientesRespuesta, False)
            Me.btnMarcarTodoPendResp.Text = "Marcar Todo"
            AuxBooleanResp = False
        End If
    End Sub

    ''' <summary>
    ''' Skips the new-row placeholder. The cast of Cells(0) to a checkbox cell relies on the
    ''' checkbox column being first.
    ''' </summary>
    Public Sub MarcarDesmarcarTodo(dgv As DataGridView, valorDelCheck As Boolean)
        If dgv.Rows.Count > 0 Then
            For Each row As DataGridViewRow In dgv.Rows
                If row IsNot Nothing AndAlso row.IsNewRow = False Then
                    Dim cell As DataGridViewCheckBoxCell = row.Cells(0)
                    cell.Value = valorDelCheck
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' ByRef lets it hand a fresh table back to the caller's variable. The five columns must stay
    ''' in the grid's data-column order, because CargarSeleccionados fills them by position. The
    ''' loops later read them as "TIPOMOVIMIENTO" or "CODIGO", which works because DataRow lookup by
    ''' name falls back to a case-insensitive match.
    ''' </summary>
    Private Sub MakeTableDT(ByRef dt As DataTable)
        dt = New DataTable("dtSeleccionados")
        Dim c1 As New DataColumn("TipoMovimiento")
        Dim c2 As New DataColumn("Numero")
        Dim c3 As New DataColumn("Fecha")
        Dim c4 As New DataColumn("Codigo")
        Dim c5 As New DataColumn("FECGRA")

        dt.Columns.Add(c1)
        dt.Columns.Add(c2)
        dt.Columns.Add(c3)
        dt.Columns.Add(c4)
        dt.Columns.Add(c5)
    End Sub

    ''' <summary>
    ''' Builds the send list from ticked rows only. An untouched checkbox cell holds Nothing, which
    ''' Convert.ToBoolean reads as False. Each ticked row's non-checkbox cells go into the new row
    ''' by position, so the query must return exactly these five columns in this order; a sixth data
    ''' column would index past the table and throw.
    ''' </summary>
    Public Function CargarSeleccionados(dgv As DataGridView) As DataTable
        Dim dtaux As New DataTable
        MakeTableDT(dtaux)
        For Each row As DataGridViewRow In dgv.Rows
            Dim aux_row As DataRow
            If Convert.ToBoolean(row.Cells(0).Value) = True Then
                aux_row = dtaux.NewRow()
                Dim AUX_INT As Integer = 0
                For Each cell As DataGridViewCell In row.Cells
                    If TypeOf cell Is DataGridViewCheckBoxCell = False Then
                        aux_row(AUX_INT) = cell.Value
                        AUX_INT += 1
                    End If
                Next
                dtaux.Rows.Add(aux_row)
            End If
        Next
        Return dtaux
    End Function

    Private Sub btn_refresh_pend_Click_1(sender As Object, e As EventArgs) Handles btn_refresh_pend.Click
        cargarPendientesDeRespuestas()
    End Sub

    ''' <summary>
    ''' Refreshes only after Load has finished, by clicking the refresh button so that both paths
    ''' share cargarPendientesDeRespuestas.
    ''' </summary>
    Private Sub cbTipoComprobante_resp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbTipoComprobante_env.SelectedIndexChanged
        If Instanciacion = False Then
            Me.btn_refresh_pend.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Flips between ticking and clearing every row and renames the button to show the next action.
    ''' The state is kept in AuxBooleanResp, not read back from the rows.
    ''' </summary>
    Private Sub btnMarcarTodoPendResp_Click_1(sender As Object, e As EventArgs) Handles btnMarcarTodoPendResp.Click
        If AuxBooleanResp = False Then
            MarcarDesmarcarTodo(dgvPendientesRespuesta, True)
            Me.btnMarcarTodoPendResp.Text = "Desmarcar Todo"
            AuxBooleanResp = True
        Else
            MarcarDesmarcarTodo(dgvPendientesRespuesta, False)
            Me.btnMarcarTodoPendResp.Text = "Marcar Todo"
            AuxBooleanResp = False
        End If
    End Sub

    ''' <summary>
    ''' Assigning Text, as agregarLog does, puts the caret back at the start. This handler moves it
    ''' to the end after every change so the newest entry stays in view.
    ''' </summary>
    Private Sub LOGENVIO_TextChanged(sender As Object, e As EventArgs) Handles LOGENVIO.TextChanged
        LOGENVIO.SelectionStart = LOGENVIO.Text.Length
        LOGENVIO.SelectionLength = 0
        LOGENVIO.ScrollToCaret()
    End Sub
    ''' <summary>
    ''' The batch runs on a pool thread and is awaited, so the button is enabled again only when the
    ''' batch ends. Like a timer tick, the click does nothing while isProcessRunning is set.
    ''' </summary>
    Private Async Sub btn_enviar_Click(sender As Object, e As EventArgs) Handles btn_Enviar_pend_env.Click
        If isProcessRunning Then Exit Sub
        isProcessRunning = True
        Me.btn_Enviar_pend_env.Enabled = False
        Dim textoLogEnvio As String = "<- Iniciando Proceso de Envio ->"
        AgregarTextoLog(LOGENVIO, textoLogEnvio)
        ' Task.Run unwraps the inner task, so the Await covers the whole batch. The code after the
        ' Await resumes on the UI thread, which lets it touch the button directly. The empty Catch
        ' means a failed batch ends the same way as a finished one.
        Dim enviar As Task = Task.Run(Function() EnvioPendientesAsyncSeleccionados())
        Try
            Await enviar
        Catch ex As Exception
        Finally
            isProcessRunning = False
        End Try
        Me.btn_Enviar_pend_env.Enabled = True
    End Sub


    ''' <summary>
    ''' Appends by reassigning the whole Text. The loops reach it only through BeginInvoke, so it
    ''' runs on the UI thread, and each entry they build already starts with a line break.
    ''' </summary>
    Public Sub agregarLog(texto As String)
        LOGENVIO.Text += texto
    End Sub

    ''' <summary>
    ''' Turns a JSON reply into readable lines, using only the first element for the list types and
    ''' the first dE_List entry for the query types. The loops pass plain status text, not JSON: for
    ''' "Comprobante Enviado" the deserializer throws, and the Catch returns the text plus a line
    ''' break. An empty list throws on element 0 and also falls back to the raw text. A responseType
    ''' that matches no Case returns an empty string.
    ''' </summary>
    Public Shared Function GetResponseMessage(mensaje As String, responseType As Fn.Utils.ResponseTypes) As String
        Dim result As New System.Text.StringBuilder

        Try
            Select Case responseType
                Case Fn.Utils.ResponseTypes.EnvioDe
                    Dim resp As List(Of Esquemas.EnvioDEresponse) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Esquemas.EnvioDEresponse))(mensaje)
                    result.Append(String.Format("Numero de Comprobante: {0}, estado: {1}", resp(0).numeroComprobante, resp(0).estado) & vbNewLine)
                    result.Append(String.Format("Respuesta: {0}", resp(0).descripcionResultado) & vbNewLine)
                Case Fn.Utils.ResponseTypes.Consulta
                    Dim resp As Esquemas.ConsultasResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Esquemas.ConsultasResponse)(mensaje)
                    result.Append(String.Format("Numero de Comprobante: {0}, estado: {1}", resp.dE_List(0).numeroComprobante, resp.dE_List(0).estado) & vbNewLine)
                    result.Append(String.Format("Respuesta: {0}", resp.dE_List(0).descripcionResultado) & vbNewLine)
                Case Fn.Utils.ResponseTypes.Cancelacion
                    Dim resp As List(Of Esquemas.CancelacionResponse) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Esquemas.CancelacionResponse))(mensaje)
                    result.Append(String.Format("Numero de Comprobante: {0}, estado del comprobante: {1}", resp(0).numeroComprobante, resp(0).estado) & vbNewLine)
                    result.Append(String.Format("Respuesta: {0}", resp(0).descripcionResultado) & vbNewLine)
                Case Fn.Utils.ResponseTypes.Inutilizacion
                    Dim resp As List(Of Esquemas.InutilizacionResponse) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Esquemas.InutilizacionResponse))(mensaje)
                    result.Append(String.Format("Numero de Comprobante: {0}, estado del comprobante: {1}", resp(0).numeroComprobante, resp(0).estado) & vbNewLine)
                    result.Append(String.Format("Respuesta: {0}", resp(0).descripcionResultado) & vbNewLine)
                Case Fn.Utils.ResponseTypes.Estado
                    Dim resp As List(Of Esquemas.EnvioDEresponse) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Esquemas.EnvioDEresponse))(mensaje)
                    ' Estado returns only the first element's state with no line break, unlike
                    ' EstadoConsulta, which adds one.
                    result.Append(String.Format("{0}", resp(0).estado))
                Case Fn.Utils.ResponseTypes.EstadoConsulta
                    Dim resp As Esquemas.ConsultasResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Esquemas.ConsultasResponse)(mensaje)
                    result.Append(String.Format("{0}", resp.dE_List(0).estado) & vbNewLine)
            End Select
        Catch ex As Exception
            result.Append(mensaje & vbNewLine)
        End Try

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Manual-send entry point, started by btn_enviar_Click on a pool thread. It reads four Kude
    ''' codes from ApiSettings in the appsettings.json file beside the executing assembly, copies
    ''' the ticked grid rows, creates a fresh cancellation source and hands them to
    ''' EnviarComprobantesElectronicosSeleccionadosSelect. A missing key leaves its code as Nothing
    ''' and the batch still runs; a missing file shows a message and nothing is sent.
    ''' </summary>
    Public Async Function EnvioPendientesAsyncSeleccionados() As Task
        ws = New MiFacturaServices.Ws(URL_FAC)
        Dim KuDeFE As String
        Dim KuDeNCE As String
        Dim KuDeREM As String
        Dim KuDeAFE As String

        Try
            Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            Dim assemblyPath As String = assembly.Location
            Dim executablePath As String = IO.Path.GetDirectoryName(assemblyPath)
            Dim configFilePath As String = IO.Path.Combine(executablePath, "appsettings.json")

            ' Verificar si el archivo appsettings.json existe
            If Not IO.File.Exists(configFilePath) Then
                MsgBox("El archivo appsettings.json no se encuentra.", MsgBoxStyle.Critical, "Error")
                Exit Function
            End If

            ' Leer el contenido del archivo JSON
            Dim jsonContent As String = IO.File.ReadAllText(configFilePath)
            ' A malformed file throws JsonReaderException, which is caught below. The method then
            ' only writes to the console and continues with Nothing for every code.
            Dim json As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(jsonContent)

            ' Asegurarse de que la sección ApiSettings existe
            If json.SelectToken("ApiSettings") IsNot Nothing Then
                Dim apiSettings As Newtonsoft.Json.Linq.JObject = json("ApiSettings")

                ' Each code is read independently. A file with only KudeFE fills KuDeFE and leaves
                ' the other three Nothing, and those Nothing values then reach
                ' ProcesarLotePorFactura for their document types.
                If apiSettings.SelectToken("KudeFE") IsNot Nothing Then
                    KuDeFE = apiSettings("KudeFE").ToString()
                End If

                If apiSettings.SelectToken("KudeNCE") IsNot Nothing Then
                    KuDeNCE = apiSettings("KudeNCE").ToString()
                End If

                If apiSettings.SelectToken("KudeREM") IsNot Nothing Then
                    KuDeREM = apiSettings("KudeREM").ToString()
                End If

                If apiSettings.SelectToken("KudeAFE") IsNot Nothing Then
                    KuDeAFE = apiSettings("KudeAFE").ToString()
                End If

            End If

            Console.WriteLine("Configuración cargada correctamente.")
        Catch ex As IO.FileNotFoundException
            Console.WriteLine("Error: El archivo no se encuentra.")
        Catch ex As Newtonsoft.Json.JsonReaderException
            Console.WriteLine("Error: El archivo JSON no está bien formado.")
        Catch ex As Exception
            Console.WriteLine("Error inesperado: " & ex.Message)
        End Try
        Dim textoLogEnvio As String = ""
        ' The ticked rows are copied into a separate table at this point, so changing ticks or
        ' reloading the grid during the batch does not change what is sent.
        Dim dtcomprobantes As DataTable = CargarSeleccionados(dgvPendientesRespuesta)
        ' Cancellation Token Source
        cts = New CancellationTokenSource()

        ' Await llamada al método asíncrono con los datos cargados
        Await EnviarComprobantesElectronicosSeleccionadosSelect(dtcomprobantes, cts.Token, KuDeFE, KuDeNCE, KuDeREM, KuDeAFE)
    End Function
    ''' <summary>
    ''' Processes the ticked rows one by one. For each row it derives the movement code, Kude code,
    ''' source table and query type from TIPOMOVIMIENTO, and asks the state service about the
    ''' document. It then resubmits rejected documents, copies data back for INGRESADO or APROBADO,
    ''' or stops the batch for any other state. Each handled row ends with a log entry sent to the
    ''' UI thread and a configured pause. It differs from
    ''' EnviarComprobantesElectronicosSeleccionados only in building the message without a line
    ''' break after the status and with a closing "Finalizando" line.
    ''' </summary>
    Public Async Function EnviarComprobantesElectronicosSeleccionadosSelect(dtcomprobantes As DataTable, ct As CancellationToken, KuDeFE As String, KuDeNCE As String, KuDeREM As String, KuDeAFE As String) As Task
        Dim mensajeLog As String
        veces += 1

        Console.WriteLine(veces)
        Dim respuesta As Boolean = False
        Dim codigo As Integer = 0
        Dim cod As String = ""
        Dim Comprobante As Integer = 0
        Dim movimiento As Integer = 0
        Dim proceso As Boolean = False
        Dim caso As Integer = 0
        Dim estado As Integer = 0
        Dim FECCOMP As String
        Dim FECGRA As String
        Dim FECENV As Date
        Dim ConsultaRespuesta As ReEnvio_ReConsulta
        Dim estadoConsulta As String
        Dim Error_msg As String

        ' proceso latches cancellation. Once the token is seen as cancelled, every remaining row
        ' is skipped by Continue For with no logging and no pause, so the loop simply runs out.
        For i As Integer = 0 To dtcomprobantes.Rows.Count - 1
            caso = 0 : respuesta = False : estadoConsulta = ""
            Try
                If ct.IsCancellationRequested Then
                    Console.WriteLine("Proceso cancelado.")
                    proceso = True
                End If

                If proceso Then
                    Continue For
                End If


                ' CODIGO is converted to Integer here; a non-numeric value throws into this row's
                ' Catch.
                codigo = dtcomprobantes.Rows(i)("CODIGO")
                Comprobante = 1
                ' The four type strings must match TIPOMOVIMIENTO exactly. A row matching none of
                ' them sends nothing and, with respuesta False and no "Verificar", is logged as a
                ' failed send.
                If dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "Factura" Then
                    movimiento = codigoMovVenta
                    cod = KuDeFE

                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now
                    codigo = dtcomprobantes.Rows(i)("CODIGO")

                    ' Each type reads its timbrado from its own table and column:
                    ' VENTAS.NROTIMBRADO here, DEVOLUCION.TIMBRADO, TRANFERENCIA.NROTIMBRADO and
                    ' COMPRAS.NROTIMBRADO in the other branches.
                    Nrotimbrado = sentFuncion.Descripcion_Tabla("NROTIMBRADO", "VENTAS", "CODVENTA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    ' The state query uses FAC_URL3, so ConsultaFactura is rebuilt for every row
                    ' from the value just read.
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMVENTA", "VENTAS", "CODVENTA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    ' Same fixed split as in reenvioventa: characters 0–2, 3–5 and 6–12 of the
                    ' stored number. A shorter number throws, and the row goes to the Catch.
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ' Query type 1 for sales; the other branches pass 5, 7 and 4.
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 1)
                    ' Resultado "0" sends the document as a first submission in the Else branch;
                    ' any other value leaves the decision to EstadoProceso.
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            ' The XML is rebuilt before every resubmission so the service receives
                            ' what the procedure stores now; the rebuild's result is not checked.
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            caso = 1
                            ' The URL is switched to FAC_URL and a new instance is built before
                            ' sending. .Result blocks this pool thread until the submission
                            ' finishes, and its Boolean decides whether the log says "Comprobante
                            ' Enviado" or shows the error text.
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            caso = 2
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            ' INGRESADO and APROBADO send nothing. The service's KUDE, CDC, signed
                            ' XML and ID are written to the source row, and estadoConsulta is set
                            ' so the log shows "Respuesta API" instead of an error.
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            ' Exit For leaves the loop at once, so this row gets no log entry and
                            ' no later row in the batch is processed.
                            caso = 5
                            Exit For
                        End If
                    Else
                        ' First submission for a document that the state query answered with "0".
                        ' The XML is still regenerated first, and caso stays 0.
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If


                ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaCredito" Then
                    ' Returns use codigoMovDev (4), both for RegenerarXML, which picks
                    ' SP_NOTACREDITO_GUARDA_XML, and for the write-back to DEVOLUCION, together
                    ' with the KudeNCE code.
                    movimiento = codigoMovDev
                    cod = KuDeNCE

                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now

                    ' The timbrado column is TIMBRADO in DEVOLUCION, unlike NROTIMBRADO in the
                    ' other tables.
                    Nrotimbrado = sentFuncion.Descripcion_Tabla("TIMBRADO", "DEVOLUCION", "CODDEVOLUCION", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMDEVOLUCION", "DEVOLUCION", "CODDEVOLUCION", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ' Query type 5 for returns. The number comes from NUMDEVOLUCION with the same
                    ' 3-3-7 split.
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 5)
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            caso = 1
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            caso = 2
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            caso = 5
                            Exit For
                        End If
                    Else
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If
                ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaRemision" Then
                    ' Remission notes use codigoMovNotaRemision (1), so regeneration runs
                    ' SP_TRANSFERENCIA_GUARDA_XML and the write-back targets TRANFERENCIA by
                    ' CODTRANSFERENCIA, with the KudeREM code.
                    movimiento = codigoMovNotaRemision
                    cod = KuDeREM

                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now

                    Nrotimbrado = sentFuncion.Descripcion_Tabla("NROTIMBRADO", "TRANFERENCIA", "CODTRANSFERENCIA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMTRANSFERENCIA", "TRANFERENCIA", "CODTRANSFERENCIA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ' Query type 7 for remission notes.
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 7)
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            caso = 1
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            caso = 2
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            caso = 5
                            Exit For
                        End If
                    Else
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If
                ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaCompra" Then
                    ' Purchase notes use codigoMovcompra (3): SP_AUTOFACTURA_GUARDA_XML for
                    ' regeneration and COMPRAS by CODCOMPRA for the write-back, with the KudeAFE
                    ' code.
                    movimiento = codigoMovcompra
                    cod = KuDeAFE

                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now

                    Nrotimbrado = sentFuncion.Descripcion_Tabla("NROTIMBRADO", "COMPRAS", "CODCOMPRA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMCOMPRA", "COMPRAS", "CODCOMPRA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ' Query type 4 for purchases.
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 4)
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            caso = 1
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            caso = 2
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            caso = 5
                            Exit For
                        End If
                    Else
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If
                End If

                ' The first line of the log entry comes from respuesta and estadoConsulta. A
                ' successful submission gives "Comprobante Enviado", a write-back gives "Respuesta
                ' API", and everything else, including an unmatched type, gives the error text.
                If respuesta = False And estadoConsulta <> "Verificar" Then
                    Error_msg = "Error al enviar el Comprobante"
                ElseIf respuesta = True Then
                    Error_msg = "Comprobante Enviado"
                ElseIf estadoConsulta = "Verificar" Then
                    Error_msg = "Respuesta API"
                End If
                ' The dates come from the row's FECHA and FECGRA as read in its branch. FECENV is
                ' the local time at which that branch started.
                mensajeLog = vbNewLine & "Fecha Comprobante: " & FECCOMP & vbNewLine
                mensajeLog = mensajeLog & "Fecha Grabacion Comprobante: " & FECGRA & vbNewLine
                mensajeLog = mensajeLog & "Fecha Envio: " & FECENV & vbNewLine
                mensajeLog = mensajeLog & "EnvioDE: " & dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") & " - " & codigo & vbNewLine
                mensajeLog = mensajeLog & dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") & " Nº: " & dtcomprobantes.Rows(i)("NUMERO") & vbNewLine
                ' caso adds the state the service reported. A RECHAZADO document resubmitted
                ' successfully logs "Comprobante Enviado", then "Comprobante Rechazado", then the
                ' closing line.
                Select Case caso
                    Case 1
                        Error_msg += vbNewLine & "Comprobante Rechazado Reingresado"
                        Error_msg += vbNewLine & "<- Finalizando Proceso de Envio ->"
                    Case 2
                        Error_msg += vbNewLine & "Comprobante Rechazado"
                        Error_msg += vbNewLine & "<- Finalizando Proceso de Envio ->"
                    Case 3
                        Error_msg += vbNewLine & "Comprobante Ingresado"
                        Error_msg += vbNewLine & "<- Finalizando Proceso de Envio ->"
                    Case 4
                        Error_msg += vbNewLine & "Comprobante Aprobado"
                        Error_msg += vbNewLine & "<- Finalizando Proceso de Envio ->"
                    Case 5
                        Error_msg += vbNewLine & "El comprobante cuenta con estado: " & ConsultaRespuesta.EstadoProceso & vbNewLine & "Ya no puede ser reingresado"
                        Error_msg += vbNewLine & "<- Finalizando Proceso de Envio ->"
                End Select
                ' caso 0 covers the Resultado "0" path and unmatched types, which get only the
                ' closing line.
                If caso = 0 Then
                    Error_msg += vbNewLine & "<- Finalizando Proceso de Envio ->"
                End If
                ' Error_msg is plain text, so GetResponseMessage returns it unchanged with a line
                ' break added.
                mensajeLog = mensajeLog & GetResponseMessage(Error_msg, Fn.Utils.ResponseTypes.EnvioDe)
                ' BeginInvoke queues agregarLog on the UI thread and returns without waiting, so
                ' the loop does not wait for the log box.
                BeginInvoke(Sub() agregarLog(mensajeLog))
                ' The pause between rows comes from ReadJsonConfig_tiempofac, called for every row
                ' and used as milliseconds. A row that throws skips the pause.
                Await Task.Delay(CInt(Fn.Utils.ReadJsonConfig_tiempofac()))
            Catch ex As Exception
                ' An exception in one row shows its message, and the loop then moves on to the
                ' next row. The message box holds this pool thread until it is closed, so the
                ' batch pauses meanwhile.
                MsgBox(ex.Message)
            End Try
        Next

    End Function


    ''' <summary>
    ''' Entry point for both the start button and the timer. isProcessRunning stops a tick from
    ''' starting a second run while the previous one, or a manual send, is still sending. The
    ''' background task's Finally clears the flag. If loading the grid fails, the flag is cleared at
    ''' once so the next tick can try again.
    ''' </summary>
    Public Sub ejecucion()
        ws = New MiFacturaServices.Ws(URL_FAC)
        If isProcessRunning Then Exit Sub
        isProcessRunning = True

        Try
            ' The grid reload runs here on the calling thread and only updates what the user sees.
            ' The background pass queries the pending documents again on its own and does not read
            ' the grid.
            cargarPendientesDeRespuestas()
        Catch ex As Exception
            MessageBox.Show("Error al cargar pendientes: " & ex.Message)
            isProcessRunning = False
            Exit Sub
        End Try

        ' Ejecuta el envío asíncrono en background
        Task.Run(Async Function()
                     ' The task is not awaited, so ejecucion returns as soon as the task is
                     ' queued, and the empty Catch swallows any exception from the pass.
                     Try
                         Await EnvioPendientesAsync()
                     Catch ex As Exception
                     Finally
                         isProcessRunning = False
                     End Try
                 End Function)
    End Sub
    ''' <summary>
    ''' Body of a timer pass. It reads the same four Kude codes as
    ''' EnvioPendientesAsyncSeleccionados, then sends every pending document, not just the ticked
    ''' ones, through EnviarComprobantesElectronicosSeleccionados. A missing appsettings.json ends
    ''' the pass before anything is sent, and the Finally in ejecucion still clears the guard.
    ''' </summary>
    Public Async Function EnvioPendientesAsync() As Task
        Dim cod As String = ""
        Dim KuDeFE As String
        Dim KuDeNCE As String
        Dim KuDeREM As String
        Dim KuDeAFE As String

        Try
            Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            Dim assemblyPath As String = assembly.Location

            ' Contruttti direttory del executable
            Dim executablePath As String = IO.Path.GetDirectoryName(assemblyPath)

            ' construct the full path to the configuration file (appsettings.json)
            Dim configFilePath As String = IO.Path.Combine(executablePath, "appsettings.json")

            ' Verificar si el archivo appsettings.json existe
            If Not IO.File.Exists(configFilePath) Then
                MsgBox("El archivo appsettings.json no se encuentra.", MsgBoxStyle.Critical, "Error")
                Exit Function
            End If

            ' Leer el contenido del archivo JSON
            Dim jsonContent As String = IO.File.ReadAllText(configFilePath)
            Dim json As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(jsonContent)

            ' Asegurarse de que la sección ApiSettings existe
            If json.SelectToken("ApiSettings") IsNot Nothing Then
                Dim apiSettings As Newtonsoft.Json.Linq.JObject = json("ApiSettings")

                If apiSettings.SelectToken("KudeFE") IsNot Nothing Then
                    KuDeFE = apiSettings("KudeFE").ToString()
                End If

                If apiSettings.SelectToken("KudeNCE") IsNot Nothing Then
                    KuDeNCE = apiSettings("KudeNCE").ToString()
                End If

                If apiSettings.SelectToken("KudeREM") IsNot Nothing Then
                    KuDeREM = apiSettings("KudeREM").ToString()
                End If

                If apiSettings.SelectToken("KudeAFE") IsNot Nothing Then
                    KuDeAFE = apiSettings("KudeAFE").ToString()
                End If

            End If

            Console.WriteLine("Configuración cargada correctamente.")
        Catch ex As IO.FileNotFoundException
            Console.WriteLine("Error: El archivo no se encuentra.")
        Catch ex As Newtonsoft.Json.JsonReaderException
            Console.WriteLine("Error: El archivo JSON no está bien formado.")
        Catch ex As Exception
            Console.WriteLine("Error inesperado: " & ex.Message)
        End Try

        Dim dtcomprobantes As DataTable
        ' Empty filters ask for every pending type regardless of the combo, and the query runs on
        ' this pool thread, independently of the grid.
        dtcomprobantes = Fn.Consultas.GetPendientesDeEnvio_F("", "", "")
        ' Cancellation Token Source
        cts = New CancellationTokenSource()

        ' Await llamada al método asíncrono con los datos cargados
        Await EnviarComprobantesElectronicosSeleccionados(dtcomprobantes, cts.Token, KuDeFE, KuDeNCE, KuDeREM, KuDeAFE)

    End Function
    ''' <summary>
    ''' Simpler send loop without the state query, XML regeneration or write-back. Every row goes
    ''' straight to ProcesarLotePorFactura through the ws field and the current URL_FAC, and the
    ''' call is awaited instead of blocking. Any exception from the send counts as a failure, and
    ''' only the type, code and number are logged.
    ''' </summary>
    Public Async Function EnviarComprobantesElectronicosSeleccionados2(dtcomprobantes As DataTable, ct As CancellationToken, KuDeFE As String, KuDeNCE As String, KuDeREM As String, KuDeAFE As String) As Task
        Dim mensajeLog As String
        veces += 1

        Console.WriteLine(veces)
        Dim respuesta As Boolean = False
        Dim codigo As Integer = 0
        Dim cod As String = ""
        Dim Comprobante As Integer = 0
        Dim movimiento As Integer = 0
        Dim proceso As Boolean = False
        Dim error_msg As String

        For i As Integer = 0 To dtcomprobantes.Rows.Count - 1
            If ct.IsCancellationRequested Then
                Console.WriteLine("Proceso cancelado.")
                proceso = True
            End If

            If proceso Then
                Continue For
            End If


            codigo = dtcomprobantes.Rows(i)("CODIGO")
            Comprobante = 1
            If dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "Factura" Then
                movimiento = codigoMovVenta
                cod = KuDeFE
            ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaCredito" Then
                ' Here NotaCredito maps to codigoMovAnuNC (7), while the other loops use
                ' codigoMovDev for the same type.
                movimiento = codigoMovAnuNC
                cod = KuDeNCE
            ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaRemision" Then
                movimiento = codigoMovNotaRemision
                cod = KuDeREM
            ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaCompra" Then
                movimiento = codigoMovcompra
                cod = KuDeAFE
            End If

            Try
                respuesta = Await ws.ProcesarLotePorFactura(codigo, cod, Comprobante, movimiento, URL_FAC)
            Catch ex As Exception
                respuesta = False
            End Try

            If respuesta = False Then
                error_msg = "Error al enviar el Comprobante"
            ElseIf respuesta = True Then
                error_msg = "Comprobante Enviado"
            End If

            mensajeLog = vbNewLine & "EnvioDE: " & dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") & " - " & codigo & vbNewLine
            mensajeLog = mensajeLog & vbNewLine & dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") & " - " & dtcomprobantes.Rows(i)("NUMERO") & vbNewLine
            mensajeLog = mensajeLog & GetResponseMessage(error_msg, Fn.Utils.ResponseTypes.EnvioDe)
            BeginInvoke(Sub() agregarLog(mensajeLog))

            Await Task.Delay(CInt(Fn.Utils.ReadJsonConfig_tiempofac()))
        Next

    End Function


    ''' <summary>
    ''' Timer-pass loop over all pending documents; the per-row steps are those of
    ''' EnviarComprobantesElectronicosSeleccionadosSelect. Here each status line ends with a line
    ''' break and no closing "Finalizando" line is added, so entries are separated only by the line
    ''' break that mensajeLog starts with.
    ''' </summary>
    Public Async Function EnviarComprobantesElectronicosSeleccionados(dtcomprobantes As DataTable, ct As CancellationToken, KuDeFE As String, KuDeNCE As String, KuDeREM As String, KuDeAFE As String) As Task
        Dim mensajeLog As String
        veces += 1
        Console.WriteLine(veces)
        Dim respuesta As Boolean = False
        Dim codigo As Integer = 0
        Dim cod As String = ""
        Dim Comprobante As Integer = 0
        Dim movimiento As Integer = 0
        Dim proceso As Boolean = False
        Dim caso As Integer = 0
        Dim estado As Integer = 0
        Dim FECCOMP As String
        Dim FECGRA As String
        Dim FECENV As Date
        Dim ConsultaRespuesta As ReEnvio_ReConsulta
        Dim estadoConsulta As String
        Dim Error_msg As String

        For i As Integer = 0 To dtcomprobantes.Rows.Count - 1
            ' Reset on every row so that the lines added to the log describe this row only.
            caso = 0 : respuesta = False : estadoConsulta = ""
            Try
                If ct.IsCancellationRequested Then
                    Console.WriteLine("Proceso cancelado.")
                    proceso = True
                End If

                If proceso Then
                    Continue For
                End If

                codigo = dtcomprobantes.Rows(i)("CODIGO")
                Comprobante = 1
                If dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "Factura" Then
                    movimiento = codigoMovVenta
                    cod = KuDeFE

                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now
                    codigo = dtcomprobantes.Rows(i)("CODIGO")

                    ' The timbrado read here goes into the shared Nrotimbrado field, which is what
                    ' the state query receives.
                    Nrotimbrado = sentFuncion.Descripcion_Tabla("NROTIMBRADO", "VENTAS", "CODVENTA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMVENTA", "VENTAS", "CODVENTA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 1)
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            caso = 1
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            caso = 2
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            ' The write-back's Boolean is ignored. If the UPDATE itself throws,
                            ' the row's Catch shows the message and no log entry is written for
                            ' the row.
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            ' Exit For ends the whole pass, and the rows after this one are left
                            ' for a later pass.
                            caso = 5
                            Exit For
                        End If
                    Else
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If


                ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaCredito" Then
                    movimiento = codigoMovDev
                    cod = KuDeNCE
                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now

                    Nrotimbrado = sentFuncion.Descripcion_Tabla("TIMBRADO", "DEVOLUCION", "CODDEVOLUCION", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMDEVOLUCION", "DEVOLUCION", "CODDEVOLUCION", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ' Query type 5 for returns, as in the manual loop; only the query type and the
                    ' source table differ between branches.
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 5)
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            caso = 1
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            caso = 2
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            caso = 5
                            Exit For
                        End If
                    Else
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If
                ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaRemision" Then
                    movimiento = codigoMovNotaRemision
                    cod = KuDeREM

                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now

                    Nrotimbrado = sentFuncion.Descripcion_Tabla("NROTIMBRADO", "TRANFERENCIA", "CODTRANSFERENCIA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMTRANSFERENCIA", "TRANFERENCIA", "CODTRANSFERENCIA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 7)
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            caso = 1
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            caso = 2
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            caso = 5
                            Exit For
                        End If
                    Else
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If
                ElseIf dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") = "NotaCompra" Then
                    movimiento = codigoMovcompra
                    cod = KuDeAFE


                    FECCOMP = dtcomprobantes.Rows(i)("FECHA")
                    FECGRA = dtcomprobantes.Rows(i)("FECGRA")
                    FECENV = Date.Now

                    Nrotimbrado = sentFuncion.Descripcion_Tabla("NROTIMBRADO", "COMPRAS", "CODCOMPRA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL3", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                    ConsultaFactura = New ReEnvio_ReConsulta(URL_FAC)
                    Dim numerito As String = sentFuncion.Descripcion_Tabla("NUMCOMPRA", "COMPRAS", "CODCOMPRA", dtcomprobantes.Rows(i)("CODIGO"), 1)
                    Dim Establecimiento1 As String = numerito.Substring(0, 3)
                    Dim Punto1 As String = numerito.Substring(3, 3)
                    Dim Ndven As String = numerito.Substring(6, 7)
                    ConsultaRespuesta = ConsultaFactura.ConsultaEstadoFactura(Establecimiento1, Punto1, Nrotimbrado, Ndven, 4)
                    If ConsultaRespuesta.Resultado <> "0" Then
                        If ConsultaRespuesta.EstadoProceso = "RECHAZADO_REINGRESADO" Then
                            caso = 1
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "RECHAZADO" Then
                            caso = 2
                            RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                            URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                            ws = New MiFacturaServices.Ws(URL_FAC)
                            respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                            If respuesta Then
                            End If
                        ElseIf ConsultaRespuesta.EstadoProceso = "INGRESADO" Then
                            estadoConsulta = "Verificar"
                            caso = 3
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        ElseIf ConsultaRespuesta.EstadoProceso = "APROBADO" Then
                            estadoConsulta = "Verificar"
                            caso = 4
                            UpdateTransfElectronica(Val(dtcomprobantes.Rows(i)("CODIGO")), ConsultaRespuesta.KUDE, CLng(ConsultaRespuesta.ID_ELECTRONICA), ConsultaRespuesta.CDC, ConsultaRespuesta.XML_FIRMADO, movimiento)
                        Else
                            caso = 5
                            Exit For
                        End If
                    Else
                        RegenerarXML(dtcomprobantes.Rows(i)("CODIGO"), 1, movimiento)
                        URL_FAC = sentFuncion.Descripcion_Tabla("FAC_URL", "VENTASCONFIG", " CODEMPRESA = " & 1 & "---AVE MARIA", "", 1)
                        ws = New MiFacturaServices.Ws(URL_FAC)
                        respuesta = ws.ProcesarLotePorFactura(dtcomprobantes.Rows(i)("CODIGO"), cod, 1, movimiento, URL_FAC).Result
                        If respuesta Then
                        Else
                        End If
                    End If
                End If

                ' An APROBADO row gives "Respuesta API" with its line break, then the Select adds
                ' another break and "Comprobante Aprobado", so the two status lines have a blank
                ' line between them.
                If respuesta = False And estadoConsulta <> "Verificar" Then
                    Error_msg = "Error al enviar el Comprobante" & vbNewLine
                ElseIf respuesta = True Then
                    Error_msg = "Comprobante Enviado" & vbNewLine
                ElseIf estadoConsulta = "Verificar" Then
                    Error_msg = "Respuesta API" & vbNewLine
                End If

                mensajeLog = vbNewLine & "Fecha Comprobante: " & FECCOMP & vbNewLine
                mensajeLog = mensajeLog & "Fecha Grabacion Comprobante: " & FECGRA & vbNewLine
                mensajeLog = mensajeLog & "Fecha Envio: " & FECENV & vbNewLine
                mensajeLog = mensajeLog & "EnvioDE: " & dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") & " - " & codigo & vbNewLine
                mensajeLog = mensajeLog & dtcomprobantes.Rows(i)("TIPOMOVIMIENTO") & " Nº: " & dtcomprobantes.Rows(i)("NUMERO") & vbNewLine
                Select Case caso
                    Case 1
                        Error_msg += vbNewLine & "Comprobante Rechazado Reingresado"
                    Case 2
                        Error_msg += vbNewLine & "Comprobante Rechazado"
                    Case 3
                        Error_msg += vbNewLine & "Comprobante Ingresado"
                    Case 4
                        Error_msg += vbNewLine & "Comprobante Aprobado"
                    Case 5
                        Error_msg += vbNewLine & "El comprobante cuenta con estado: " & ConsultaRespuesta.EstadoProceso & vbNewLine & "Ya no puede ser reingresado"
                End Select

                mensajeLog = mensajeLog & GetResponseMessage(Error_msg, Fn.Utils.ResponseTypes.EnvioDe)
                ' The entry is queued to the UI thread without waiting, as in the manual loop.
                BeginInvoke(Sub() agregarLog(mensajeLog))

                ' Pause between rows, in milliseconds, from ReadJsonConfig_tiempofac. A long batch
                ' can outlast several timer ticks, and those ticks return early meanwhile.
                Await Task.Delay(CInt(Fn.Utils.ReadJsonConfig_tiempofac()))
            Catch ex As Exception
                ' A message box here holds this pool thread, and with it isProcessRunning, until
                ' the user closes it. Timer ticks keep returning early in the meantime.
                MsgBox(ex.Message)
            End Try
        Next

    End Function


End Class
