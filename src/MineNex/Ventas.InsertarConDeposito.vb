' Records one complete sale inside a single database transaction. It reserves the next sale code
' and a free receipt number, then writes the sale header. After that it writes the detail lines
' with optional stock decrements, the installments, budget links, container movements and an
' optional ticket link. When the sale is paid at once, it also writes cash receipts with their
' payment forms, cheques, cards and credit notes, and finally runs an electronic-invoice
' procedure. All statements run through the shared cmd, bound to sqlc and myTrans at the start, so
' they commit or roll back together; values travel as numbered parameters made by Parametro and
' ParametroNumero.
Imports System.Data.SqlClient

Partial Public Class Ventas

#Region "Insert/Updates"
    ''' <summary>
    ''' Returns the new CODVENTA, or 0 when any step fails and the transaction is rolled back.
    ''' Amount and quantity strings, both the arguments and the DataTable cells, are expected in the
    ''' "1.234,56" style, with dots grouping thousands and a comma before decimals. detalles,
    ''' detcobranza, dtPresupuestoVenta and dtEnvase are always iterated, so they must not be
    ''' Nothing, even when empty. The four optional payment tables are read only when modalidad is
    ''' "0" and numcaja is above zero.
    ''' </summary>
    Public Function InsertarConDep(codDeposito As String, codSucursalPertenece As Long, codMoneda As Long, codUsuario As Long, codEmpresa As Long, codSucursal As Integer, ByVal numsucursal As String, codCliente As Long, _
                                    codComprobante As Integer, numVenta As String, numVentaTimbrado As String, fechaVenta As Date, _
                                    cotizacion1 As String, cotizacion2 As String, total_exenta As String, _
                                    total_gravada As String, total_iva As String, total_descuento As String, porcendescuento As String, _
                                    codvendedor As Integer, estado As Integer, tipoVenta As String, detalles As DataTable, detcobranza As DataTable, modalidad As String _
                                    , ByVal DirEnvio As String, ByVal codigo_ip As String, ByVal dtPresupuestoVenta As DataTable, _
                                    ByVal dtEnvase As DataTable, tipoPrecio As Integer, PuntoExpedicion As String, _
                                    CodSucursalTimbrado As String, IVA_VENTAS As String, IRE_VENTAS As String, _
                                    IRP_RSP_VENTAS As String, NOIMPUTA_VENTAS As String, codveh As String, codchofer As String, _
                                    Optional ByVal dtFormaCobro As DataTable = Nothing, Optional dtTarjeta As DataTable = Nothing, _
                                    Optional dtCheque As DataTable = Nothing, Optional dtNotaCredito As DataTable = Nothing, _
                                    Optional vuelto As String = "0", Optional numcaja As String = "0", Optional cantCero As Integer = 7, Optional codticket As Long = 0) As Long

        ' ser.Abrir must leave sqlc open, because BeginTransaction on the next line requires an
        ' open connection. The transaction name "insertarventas" is the one Rollback uses in the
        ' Catch block.
        ser.Abrir(sqlc)
        Me.myTrans = Me.sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "insertarventas")
        ' Every later ExecuteReader and ExecuteNonQuery goes through this command. Binding both
        ' the connection and the transaction here makes all of them part of myTrans, and SqlClient
        ' rejects a command without its Transaction set while the connection has a pending
        ' transaction.
        Me.cmd.Connection = Me.sqlc
        Me.cmd.Transaction = Me.myTrans
        Dim codInsertado As Long
        Dim codPresupuesto As Long
        Dim Fila As Integer
        Dim linea As Integer
        Dim dr1 As DataRow

        Dim cantMinV As String
        Dim cantV As String
        Dim cantEnvaseV As String
        Dim precV As String
        Dim precNetoV As String
        Dim precListaV As String
        Dim costoPromV As String
        Dim ultCostoV As String
        Dim ivaV As String
        Dim descV As String
        Dim porComiV As String
        Dim cantBrutaV As String
        Dim pesoV As String

        Dim codVenta, cant, codigo As Long
        Dim p, tot, pi, totgral As Decimal
        Dim cantCosto As Decimal
        Dim pivuelto, PrecioMayor As String
        Dim carcol, codProductoN As String
        Dim codNumeroCuota As Integer
        Dim vto, tex, tgr, tiv, tcd As String
        Dim codcuota As Integer
        Dim tdesc As Decimal
        Dim codvendedort As Integer
        Dim TipoVentas As Integer

        Dim total, totalmayor As Decimal
        Dim ImporteV As String
        Dim porcen As Decimal = 100
        Dim intcoti As Decimal
        intcoti = 0
        Dim SQLEnvase As String

        Dim CodCajaIngreso As Long
        Dim ImporteForma As String = ""
        Dim cotizacionV1 As String
        Dim cotizacionV2 As String
        Dim CodFacturaCobrada As Long = 0

        Dim codNotaCredito As Long = 0
        ' In VB an empty string also compares equal to Nothing, so both Nothing and "" become the
        ' "NULL" marker. A value of "0" is compared numerically and becomes the marker too, and
        ' any other value is only trimmed. The header insert later turns the marker into DBNull.
        If codDeposito = Nothing Then
            codDeposito = "NULL"
        Else
            If codDeposito = 0 Then
                codDeposito = "NULL"
            Else
                codDeposito = codDeposito.Trim
            End If
        End If

        ' Nothing, blank or "0" (after trimming, so " 0 " counts) become the "NULL" marker. Any
        ' other text, such as "00", is kept and stored as given.
        If codveh = Nothing Then
            codveh = "NULL"
        Else
            If codveh.Trim = "" Or codveh.Trim = "0" Then
                codveh = "NULL"
            End If
        End If
        ' The driver code is normalized the same way as the vehicle code, so the header insert can
        ' test both against the same "NULL" marker.
        If codchofer = Nothing Then
            codchofer = "NULL"
        Else
            If codchofer.Trim = "" Or codchofer.Trim = "0" Then
                codchofer = "NULL"
            End If
        End If
        ' Any exception from here to the commit is handled by the Catch block, which rolls back
        ' and returns 0. The Finally block closes the connection on both paths.
        Try

            ' Clearing restarts Parametro's numbering at @P0 and drops the values of any earlier
            ' command. This batch then registers its parameters in the order they are
            ' concatenated.
            Me.cmd.Parameters.Clear()
            ' Reserves CODVENTA as MAX+1 under UPDLOCK and HOLDLOCK, which are held until myTrans
            ' ends, so a concurrent caller waits instead of reading the same maximum. It then
            ' searches for a free receipt number. For example, with CodSucursalTimbrado "001",
            ' PuntoExpedicion "002", cantCero 7 and DETPC.ULTIMO 44, @NUMORDEN is 45 and the
            ' candidate is "001002" plus five zeros plus "45". If a sale with that number already
            ' exists for the same branch and receipt type in the sale's month, the loop tries 46,
            ' and so on. With no DETPC row, the sequence starts at 1.
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & _
                    "@CONDICION INTEGER, " & vbCrLf & _
                    "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & _
                    "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & _
                    "@NUMORDEN NUMERIC(18), " & vbCrLf & _
                    "@TIMBRADO VARCHAR(25), " & vbCrLf & _
                    "@CODIGO AS NUMERIC(18), " & vbCrLf & _
                    "@NUMSUCURSAL AS CHAR(3) " & vbCrLf & _
                    "SET @CODIGO = (SELECT ISNULL(MAX(CODVENTA), 0) + 1 FROM VENTAS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                    "SET @NUMSUCURSAL = " & Parametro(numsucursal) & vbCrLf & _
                    "SET @TIMBRADO = (SELECT NROTIMBRADO FROM DETPC WHERE CODCOMPROBANTE = " & codComprobante & " AND CODSUCURSAL= " & codSucursal & " AND IP = " & Parametro(codigo_ip) & ") " & vbCrLf & _
                    "SET @CONDICION = 10 " & vbCrLf & _
                    "SET @NUMORDEN = ISNULL((SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D " & vbCrLf & _
                    "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                    "AND D.CODSUCURSAL = " & codSucursalPertenece & " " & vbCrLf & _
                    "AND D.IP = " & Parametro(codigo_ip) & " " & vbCrLf & _
                    "AND D.CODCOMPROBANTE = " & codComprobante & "), 1) " & vbCrLf & _
                    "WHILE @CONDICION = 10 " & vbCrLf & _
                    "	BEGIN " & vbCrLf & _
                    "       SET @NUMEROCOMPROBANTE1 = " & Parametro(CodSucursalTimbrado) & " + " & Parametro(PuntoExpedicion) & " + REPLICATE('0', " & cantCero & " - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbCrLf & _
                    "		SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & vbCrLf & _
                    "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1  " & vbCrLf & _
                    "       AND CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                    "       AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & _
                    "       AND (FECHAVENTA = '" & fechaVenta & "' OR ( MONTH(FECHAVENTA) = " & fechaVenta.Month & " AND YEAR(FECHAVENTA) = " & fechaVenta.Year & ") ) " & vbCrLf & _
                    "		IF @EXISTE = 0 " & vbCrLf & _
                    "			BEGIN " & vbCrLf & _
                    "				SET @NUMEROCOMPROBANTE = @NUMEROCOMPROBANTE1 " & vbCrLf & _
                    "				SET @CONDICION = 20 " & vbCrLf & _
                    "			END " & vbCrLf & _
                    "		ELSE " & vbCrLf & _
                    "			BEGIN " & vbCrLf & _
                    "				SET @NUMORDEN = @NUMORDEN + 1 " & vbCrLf & _
                    "			END " & vbCrLf & _
                    "	END " & vbCrLf & _
                    "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbCrLf & _
                    "CODCLIENTE, CODCOMPROBANTE, NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, PORCENTAJEDESCUENTO, CODVENDEDOR, TIPOVENTA, " & vbCrLf & _
                    "COTIZACION1, COTIZACION2, MODALIDADPAGO, " & vbCrLf & _
                    "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA, DIRENVIO, TIPOPRECIO, NROTIMBRADO,CODDEPOSITO, " & vbCrLf & _
                    "                    IMPUTAIVA,	IMPUTAIRE,	IMPUTAIRP_RSP,	NOIMPUTA, CODVEHICULO, CODCHOFER) " & vbCrLf & _
                    "VALUES (@CODIGO," & codMoneda & ", " & codUsuario & ", " & vbCrLf & _
                    "" & codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & vbCrLf & _
                    "" & codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, '" & fechaVenta & "', " & vbCrLf & _
                    "" & Parametro(porcendescuento) & ", " & codvendedor & ", " & Parametro(tipoVenta) & ", " & vbCrLf & _
                    "" & Parametro(cotizacion1) & ", " & Parametro(cotizacion2) & ", " & Parametro(modalidad) & ", " & vbCrLf & _
                    "" & Parametro(total_exenta) & ", " & Parametro(total_gravada) & ", " & Parametro(total_iva) & ", " & vbCrLf & _
                    "" & Parametro(total_descuento) & ", " & estado & ", GETDATE(), " & Parametro(If(DirEnvio, "")) & ", " & tipoPrecio & ", ISNULL(RTRIM(@TIMBRADO),''),"

            ' The deposit, vehicle and driver markers become DBNull parameters; CObj gives If() a
            ' common Object type. The batch then stores the sequence actually used as
            ' DETPC.ULTIMO, so the next call starts after it, and returns the code and the full
            ' number.
            sql = sql & Parametro(If(codDeposito = "" OrElse codDeposito = "NULL", CObj(DBNull.Value), codDeposito.Trim)) & " " & vbCrLf & _
                            "," & Parametro(IVA_VENTAS) & ", " & Parametro(IRE_VENTAS) & ", " & Parametro(IRP_RSP_VENTAS) & ", " & Parametro(NOIMPUTA_VENTAS) & ", " & Parametro(If(codveh = "NULL", CObj(DBNull.Value), codveh)) & ", " & Parametro(If(codchofer = "NULL", CObj(DBNull.Value), codchofer)) & ") " & vbCrLf & _
                        "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
                        "WHERE IP = " & Parametro(codigo_ip) & " AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                        "AND CODSUCURSAL = " & codSucursalPertenece & " AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & _
                        "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "
            Me.cmd.CommandText = sql
            ' ExecuteReader is needed because the batch ends with a SELECT that returns the
            ' reserved code and receipt number.
            dr = Me.cmd.ExecuteReader
            If dr.HasRows = True Then
                dr.Read()
                ' codInsertado is the CODVENTA that every detail, installment, envase, ticket,
                ' receipt and XML step below uses as its key.
                codInsertado = dr("CODIGO")
                numVenta = dr("NUMERO")
                ' The reader must be closed before the next command runs, because a SqlConnection
                ' without MARS allows only one open reader.
                dr.Close()
            End If

            ' Gives the first day of the sale's month as day/month/year text, with no zero padding
            ' on the month. It is used only as ULTIMOINVENTARIO when a stock row has to be
            ' created.
            Dim fechaStock As String = "01/" & fechaVenta.Month & "/" & fechaVenta.Year
            ' Each detail row becomes one batch: the VENTASDETALLE insert plus, for stock-tracked
            ' products, the stock update. The row must supply every column read below, plus
            ' CodProducto, CodMonedaProducto and Lin.
            For Fila = 0 To detalles.Rows.Count - 1

                ' Dots are removed and the comma becomes a decimal point, so "1.234,5" turns into
                ' "1234.5", which ParametroNumero parses with the invariant culture. Every numeric
                ' column of the row goes through the same two replacements.
                cantBrutaV = detalles.Rows(Fila)("CantidadBruta")
                cantBrutaV = cantBrutaV.Replace(".", "")
                cantBrutaV = cantBrutaV.Replace(",", ".")

                cantMinV = detalles.Rows(Fila)("CantidadMinima")
                cantMinV = cantMinV.Replace(".", "")
                cantMinV = cantMinV.Replace(",", ".")

                cantEnvaseV = detalles.Rows(Fila)("CantidadEnvase")
                cantEnvaseV = cantEnvaseV.Replace(".", "")
                cantEnvaseV = cantEnvaseV.Replace(",", ".")

                cantV = detalles.Rows(Fila)("Cantidad")
                cantV = cantV.Replace(".", "")
                cantV = cantV.Replace(",", ".")

                precV = detalles.Rows(Fila)("PrecioVentaBruto")
                precV = precV.Replace(".", "")
                precV = precV.Replace(",", ".")

                precNetoV = detalles.Rows(Fila)("PrecioVentaNeto")
                precNetoV = precNetoV.Replace(".", "")
                precNetoV = precNetoV.Replace(",", ".")

                precListaV = detalles.Rows(Fila)("PrecioVentaLista")
                precListaV = precListaV.Replace(".", "")
                precListaV = precListaV.Replace(",", ".")

                costoPromV = detalles.Rows(Fila)("CostoPromedio")
                costoPromV = costoPromV.Replace(".", "")
                costoPromV = costoPromV.Replace(",", ".")

                ultCostoV = detalles.Rows(Fila)("UltimoCosto")
                ultCostoV = ultCostoV.Replace(".", "")
                ultCostoV = ultCostoV.Replace(",", ".")

                ivaV = detalles.Rows(Fila)("PorIva")
                ivaV = ivaV.Replace(".", "")
                ivaV = ivaV.Replace(",", ".")

                descV = detalles.Rows(Fila)("PorDesc")
                descV = descV.Replace(".", "")
                descV = descV.Replace(",", ".")

                porComiV = detalles.Rows(Fila)("PorcenComi")
                porComiV = porComiV.Replace(".", "")
                porComiV = porComiV.Replace(",", ".")

                ' Parameters are reset for each row so the names restart at @P0 and the previous
                ' row's values are not sent again.
                Me.cmd.Parameters.Clear()
                ' The quantity is registered once, so the detail insert and the stock update below
                ' both refer to the same parameter name and value.
                Dim pCantidad As String = ParametroNumero(cantV)
                sql = "DECLARE @CODPRODUCTO NUMERIC(18), @CODSUCURSAL NUMERIC(18) " & vbCrLf
                ' @CODPRODUCTO is declared in the batch so the stock block appended below can
                ' reuse it without adding another parameter. LINEANUMERO comes from the row's
                ' "Lin" column.
                sql = sql & "SET @CODPRODUCTO = " & Parametro(detalles.Rows(Fila)("CodProducto")) & " " & vbCrLf & _
                    "SET @CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                    "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, " & _
                    "CANTIDADBRUTA, CANTIDADMINIMA, CANTIDADENVASE, CANTIDADVENTA, " & _
                    "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, " & _
                    "COSTOPROMEDIO,COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO) " & _
                    "VALUES (@CODPRODUCTO, " & codInsertado & ", " & "" & Parametro(detalles.Rows(Fila)("CodMonedaProducto")) & ", " & _
                    ParametroNumero(cantBrutaV) & ", " & ParametroNumero(cantMinV) & ", " & ParametroNumero(cantEnvaseV) & ", " & pCantidad & ", " & _
                    "" & ParametroNumero(precV) & ", " & ParametroNumero(precNetoV) & ", " & ParametroNumero(precListaV) & ", " & _
                    "" & ParametroNumero(costoPromV) & ", " & ParametroNumero(ultCostoV) & ", " & ParametroNumero(ivaV) & ", " & _
                    "" & ParametroNumero(descV) & ", " & ParametroNumero(porComiV) & ", " & Parametro(detalles.Rows(Fila)("Lin")) & ")" & vbCrLf

                ' Stock is touched only when Validar_Tabla returns 1 for this product's
                ' ACTUALIZARSTOCK. Stock is kept per codSucursalPertenece, not codSucursal. A
                ' missing PRODUCTOSUCURSAL row is created with the negated quantity: selling 3 of
                ' an untracked product stores CANTIDAD -3 and STOCKINICIAL 0.
                If funcion.Validar_Tabla("ACTUALIZARSTOCK", "PRODUCTOS", "CODPRODUCTO", detalles.Rows(Fila)("CodProducto"), codEmpresa) = 1 Then
                    sql = sql & " IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL " & _
                            "WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = " & codSucursalPertenece & " ) " & vbCrLf & _
                            "BEGIN    UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - " & pCantidad & "    WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = " & codSucursalPertenece & " END " & vbCrLf & _
                            "ELSE " & _
                            "BEGIN    " & "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, " & _
                            "   STOCKINICIAL, ULTIMOINVENTARIO,FECGRA)    VALUES(@CODPRODUCTO," & codSucursalPertenece & ",- " & pCantidad & ", 0, '" & fechaStock & "', GETDATE()) " & _
                            "END " & vbCrLf
                End If

                Me.cmd.CommandText = sql
                Me.cmd.ExecuteNonQuery()
            Next
            sql = ""
            ' Each collection row becomes one FACTURACOBRAR installment. The amount is sent twice
            ' because the installment's balance (SALDOCUOTA) starts equal to its full amount
            ' (IMPORTECUOTA). An empty table leaves the sale with no installments.
            For Fila = 0 To detcobranza.Rows.Count - 1

                ImporteV = detcobranza.Rows(Fila)("Importe")
                ImporteV = ImporteV.Replace(".", "")
                ImporteV = ImporteV.Replace(",", ".")

                Me.cmd.Parameters.Clear()
                sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & _
                          "VALUES (" & codInsertado & ", " & Parametro(detcobranza.Rows(Fila)("CUOTA")) & ", " & codUsuario & ", " & _
                          "" & codEmpresa & ", " & Parametro(detcobranza.Rows(Fila)("VENCIMIENTO")) & ", " & _
                          "" & ParametroNumero(ImporteV) & ", " & ParametroNumero(ImporteV) & ", GETDATE()) "
                Me.cmd.CommandText = sql
                Me.cmd.ExecuteNonQuery()
            Next
            sql = ""
            ' Links the sale to each budget listed in dtPresupuestoVenta, one insert per row.
            For Fila = 0 To dtPresupuestoVenta.Rows.Count - 1
                Me.cmd.Parameters.Clear()
                sql = "INSERT INTO VENTASPRESUPUESTO(CODVENTA, CODPRESUPUESTO) VALUES(" & codInsertado & ", " & Parametro(dtPresupuestoVenta.Rows(Fila)("CODPRESUPUESTOVENTA")) & ")"
                Me.cmd.CommandText = sql
                Me.cmd.ExecuteNonQuery()
            Next
            carcol = ""
            sql = ""
            ' Each container row is recorded against the sale and its line number. When the row
            ' says stock is controlled, the customer's container balance is updated in the same
            ' batch.
            For filaEnvase As Integer = 0 To dtEnvase.Rows.Count - 1

                cantV = dtEnvase.Rows(filaEnvase)("Cantidad")
                cantV = cantV.Replace(".", "")
                cantV = cantV.Replace(",", ".")

                pesoV = dtEnvase.Rows(filaEnvase)("Peso")
                pesoV = pesoV.Replace(".", "")
                pesoV = pesoV.Replace(",", ".")

                sql = ""
                Me.cmd.Parameters.Clear()
                ' The quantity and container code are registered once and reused by the
                ' VENTASENVASE insert and by both branches of the ENVASECLIENTE block.
                Dim pCantidadEnvase As String = ParametroNumero(cantV)
                Dim pCodEnvase As String = Parametro(dtEnvase.Rows(filaEnvase)("CodEnvase"))
                ' LOTE goes through ToString, so a DBNull lot is stored as an empty string rather
                ' than NULL.
                sql = "INSERT INTO VENTASENVASE(CODPRODUCTO, CODVENTA, LINEANUMERO, CODENVASE, CANTIDAD, PESO, CONTROLARPESO, CONTROLARSTOCK, LOTE) " & _
                    "VALUES(" & Parametro(dtEnvase.Rows(filaEnvase)("CodProducto")) & ", " & "" & codInsertado & ", " & "" & Parametro(dtEnvase.Rows(filaEnvase)("Lin")) & ", " & "" & pCodEnvase & ", " & "" & pCantidadEnvase & ", " & ParametroNumero(pesoV) & ", " & "" & Parametro(dtEnvase.Rows(filaEnvase)("ControlarPeso")) & ", " & "" & Parametro(dtEnvase.Rows(filaEnvase)("ControlarStock")) & ", " _
                    & Parametro(dtEnvase.Rows(filaEnvase)("LOTE").ToString) & " )" & vbCrLf

                ' A controlled container adds the quantity to the customer's ENVASECLIENTE
                ' balance. The first time a customer receives that container, a row is created
                ' holding just this quantity.
                If CInt(dtEnvase.Rows(filaEnvase)("ControlarStock")) = 1 Then
                    sql = sql & "IF EXISTS(SELECT CODENVASE FROM ENVASECLIENTE WHERE CODENVASE = " & pCodEnvase & " " & vbCrLf & _
                                  "AND CODCLIENTE = " & codCliente & ") " & vbCrLf & _
                                  "BEGIN " & vbCrLf & _
                                  "   UPDATE ENVASECLIENTE SET CANTIDAD = CANTIDAD + " & pCantidadEnvase & " " & vbCrLf & _
                                  "   WHERE CODENVASE = " & pCodEnvase & " " & vbCrLf & _
                                  "   AND CODCLIENTE = " & codCliente & " " & vbCrLf & _
                                  "END " & vbCrLf & _
                                  "ELSE " & vbCrLf & _
                                  "BEGIN " & vbCrLf & _
                                  "   INSERT INTO ENVASECLIENTE(CODENVASE, CODCLIENTE, CANTIDAD, FECGRA) " & vbCrLf & _
                                  "   VALUES(" & pCodEnvase & ", " & codCliente & ", " & pCantidadEnvase & ", GETDATE()) " & vbCrLf & _
                                  "END " & vbCrLf
                End If

                Me.cmd.CommandText = sql
                Me.cmd.ExecuteNonQuery()

            Next

            ' VB converts "0" to a number for this comparison, so the block runs for any positive
            ' ticket code. It marks the VENTASBALANZA ticket with ESTADO 1 and stores the ticket
            ' code on the new sale.
            If codticket > "0" Then
                sql = "UPDATE VENTASBALANZA SET ESTADO = 1 WHERE CODTICKET = " & codticket & ""
                Me.cmd.CommandText = sql
                Me.cmd.ExecuteNonQuery()

                sql = "UPDATE VENTAS SET CODTICKET = " & codticket & " WHERE CODVENTA = " & codInsertado & ""
                Me.cmd.CommandText = sql
                Me.cmd.ExecuteNonQuery()
            End If
            '------COBROS---------
            'CodIngreso, TipoIngreso, CodUsuario, CodEmpresa, NumCaja, CodMoneda, Cotizacion1,Cotizacion2 Importe, Vuelto, FecIngreso, Observacion()
            If modalidad = "0" Then
                ' Cash receipts are written only when modalidad is "0" and numcaja is above zero.
                ' CDbl throws on non-numeric text, which rolls the whole sale back. dtFormaCobro,
                ' dtCheque, dtTarjeta and dtNotaCredito must all be supplied, and dtFormaCobro
                ' needs at least one row.
                If CDbl(numcaja) > 0 Then
                    '---COBROS---
                    vuelto = vuelto.Replace(".", "")
                    ' vuelto gets the same thousands-and-comma conversion as the other amounts
                    ' before ParametroNumero parses it.
                    vuelto = vuelto.Replace(",", ".")

                    ' The receipt header's IMPORTE and NUMCAJA come from the first payment row
                    ' only; the numcaja argument is used just for the test above.
                    ImporteForma = dtFormaCobro.Rows(0)("IMPORTE")
                    ImporteForma = ImporteForma.Replace(".", "")
                    ImporteForma = ImporteForma.Replace(",", ".")

                    Me.cmd.Parameters.Clear()
                    ' Creates the CAJAINGRESOS row with TIPOINGRESO 0, using CODINGRESO as MAX+1
                    ' and the sale date as FECINGRESO. It links that receipt to the sale in
                    ' CAJAFACTURASCOBRADAS and returns the new receipt code.
                    sql = "DECLARE @CODIGO NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS )" & vbCrLf & _
                          "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, " & _
                          "CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, VUELTO, FECINGRESO, FECGRA, OBSERVACION) " & _
                          "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & Parametro(dtFormaCobro.Rows(0)("NUMCAJA")) & _
                          ", " & codMoneda & ", " & Parametro(cotizacion1) & ", " & Parametro(cotizacion2) & ", " & ParametroNumero(ImporteForma) & _
                          ", " & ParametroNumero(vuelto) & ", '" & fechaVenta & "', GETDATE(), '') " & vbCrLf & _
                          "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) " & _
                          "VALUES(@CODIGO, " & codInsertado & ") " & _
                          "SELECT @CODIGO AS CODIGO "
                    Me.cmd.CommandText = sql
                    dr = Me.cmd.ExecuteReader
                    If dr.HasRows = True Then
                        dr.Read()
                        ' Each payment form, cheque, card and credit-note row below is keyed by
                        ' this receipt code.
                        CodCajaIngreso = dr("CODIGO")
                        dr.Close()
                    End If
                    sql = ""
                    ' One CAJAFORMACOBRO row is written per payment row, with CODFORMACOBRO taken
                    ' from LINEA. The cheque, card and note rows refer back to it through that
                    ' same line number.
                    For Fila = 0 To dtFormaCobro.Rows.Count - 1
                        cotizacionV1 = dtFormaCobro.Rows(Fila)("cotizacion1")
                        cotizacionV2 = dtFormaCobro.Rows(Fila)("cotizacion2")
                        ImporteForma = dtFormaCobro.Rows(Fila)("IMPORTE")

                        cotizacionV1 = cotizacionV1.Replace(".", "")
                        cotizacionV1 = cotizacionV1.Replace(",", ".")

                        cotizacionV2 = cotizacionV2.Replace(".", "")
                        cotizacionV2 = cotizacionV2.Replace(",", ".")

                        ImporteForma = ImporteForma.Replace(".", "")
                        ImporteForma = ImporteForma.Replace(",", ".")

                        Me.cmd.Parameters.Clear()
                        sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE) " & _
                        "VALUES(" & Parametro(dtFormaCobro.Rows(Fila)("LINEA")) & ", " & _
                        CodCajaIngreso & ", " & Parametro(dtFormaCobro.Rows(Fila)("CODFORCOBRO")) & ", " & _
                        "" & Parametro(dtFormaCobro.Rows(Fila)("CODMONEDA")) & ", " & _
                        ParametroNumero(cotizacionV1) & ", " & ParametroNumero(cotizacionV2) & ", " & _
                        "" & ParametroNumero(ImporteForma) & ") "
                        Me.cmd.CommandText = sql
                        Me.cmd.ExecuteNonQuery()
                    Next
                    sql = ""
                    For Fila = 0 To dtCheque.Rows.Count - 1
                        linea = dtCheque.Rows(Fila)("linea")
                        ' Rows.Find needs dtFormaCobro to have a primary key, and returns Nothing
                        ' when no payment row has this line. In that case the dr1 reads throw and
                        ' the sale rolls back. The cheque's currency, rates and amount come from
                        ' the matching payment row.
                        dr1 = dtFormaCobro.Rows.Find(linea)
                        cotizacionV1 = dr1("cotizacion1")
                        cotizacionV2 = dr1("cotizacion2")
                        ImporteForma = dr1("IMPORTE")

                        cotizacionV1 = cotizacionV1.Replace(".", "")
                        cotizacionV1 = cotizacionV1.Replace(",", ".")

                        cotizacionV2 = cotizacionV2.Replace(".", "")
                        cotizacionV2 = cotizacionV2.Replace(",", ".")

                        ImporteForma = ImporteForma.Replace(".", "")
                        ImporteForma = ImporteForma.Replace(",", ".")

                        Me.cmd.Parameters.Clear()
                        ' The cheque is filed under the selling branch codSucursal. NUMERO and
                        ' LIBRADOR go through ToString, so DBNull values are stored as empty
                        ' strings.
                        sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR) " & _
                            "VALUES(" & linea & ", " & _
                            CodCajaIngreso & ", " & Parametro(dtCheque.Rows(Fila)("CODBANCO")) & ", " & Parametro(dtCheque.Rows(Fila)("NUMERO").ToString) & ", " & _
                            "" & Parametro(dr1("CODMONEDA")) & ", " & codSucursal & ", " & _
                            Parametro(dtCheque.Rows(Fila)("CODESTADO")) & ", " & _
                            codUsuario & ", " & _
                            codEmpresa & ", " & _
                            Parametro(dtCheque.Rows(Fila)("VENCIMIENTO")) & ", " & ParametroNumero(ImporteForma) & ", " & ParametroNumero(cotizacionV1) & ", " & ParametroNumero(cotizacionV2) & ", GETDATE(), " & Parametro(dtCheque.Rows(Fila)("LIBRADOR").ToString) & ") "

                        Me.cmd.CommandText = sql
                        Me.cmd.ExecuteNonQuery()
                    Next
                    sql = ""
                    For Fila = 0 To dtTarjeta.Rows.Count - 1
                        ' Each card row is paired with its payment row through "linea", just like
                        ' the cheques. Cards are stored with ESTADO 0 and the payment row's
                        ' amount, currency and rates.
                        linea = dtTarjeta.Rows(Fila)("linea")
                        dr1 = dtFormaCobro.Rows.Find(linea)
                        cotizacionV1 = dr1("cotizacion1")
                        cotizacionV2 = dr1("cotizacion2")
                        ImporteForma = dr1("IMPORTE")

                        cotizacionV1 = cotizacionV1.Replace(".", "")
                        cotizacionV1 = cotizacionV1.Replace(",", ".")

                        cotizacionV2 = cotizacionV2.Replace(".", "")
                        cotizacionV2 = cotizacionV2.Replace(",", ".")

                        ImporteForma = ImporteForma.Replace(".", "")
                        ImporteForma = ImporteForma.Replace(",", ".")

                        Me.cmd.Parameters.Clear()
                        sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                            "VALUES(" & linea & ", " & _
                            CodCajaIngreso & ", " & _
                            Parametro(dtTarjeta.Rows(Fila)("CODTARJETA")) & ", " & _
                            "" & Parametro(dtTarjeta.Rows(Fila)("NUMERO")) & ", " & _
                            ParametroNumero(ImporteForma) & ", " & _
                            "0" & ", " & Parametro(dr1("CODMONEDA")) & ", " & _
                            "" & ParametroNumero(cotizacionV1) & ", " & ParametroNumero(cotizacionV2) & ") "
                        Me.cmd.CommandText = sql
                        Me.cmd.ExecuteNonQuery()
                    Next
                    ' The credit-note receipt type comes from the TIPOCOMPROBANTE lookup. When
                    ' that returns 0, the first note's CODFORCOBRO is used instead and then kept
                    ' for every later note.
                    Dim codNCredito As Long = funcion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)
                    sql = ""
                    For Fila = 0 To dtNotaCredito.Rows.Count - 1
                        linea = dtNotaCredito.Rows(Fila)("linea")
                        ' Each credit-note row is paired with its payment row through "linea",
                        ' exactly as the cheque and card rows are.
                        dr1 = dtFormaCobro.Rows.Find(linea)
                        If codNCredito = 0 Then
                            codNCredito = dr1("CODFORCOBRO")
                        End If
                        cotizacionV1 = dr1("cotizacion1")
                        cotizacionV2 = dr1("cotizacion2")
                        ImporteForma = dr1("IMPORTE")

                        cotizacionV1 = cotizacionV1.Replace(".", "")
                        cotizacionV1 = cotizacionV1.Replace(",", ".")

                        cotizacionV2 = cotizacionV2.Replace(".", "")
                        cotizacionV2 = cotizacionV2.Replace(",", ".")

                        ImporteForma = ImporteForma.Replace(".", "")
                        ImporteForma = ImporteForma.Replace(",", ".")

                        Me.cmd.Parameters.Clear()
                        sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                            "VALUES(" & linea & ", " & _
                            CodCajaIngreso & ", " & codNCredito & ", " & Parametro(dtNotaCredito.Rows(Fila)("NUMERO")) & ", " & _
                            ParametroNumero(ImporteForma) & ", " & _
                            "0" & ", " & Parametro(dr1("CODMONEDA")) & ", " & _
                            "" & ParametroNumero(cotizacionV1) & ", " & ParametroNumero(cotizacionV2) & ") "
                        Me.cmd.CommandText = sql
                        Me.cmd.ExecuteNonQuery()
                    Next
                End If
            End If

            ' For receipt types marked ELECTRONICO, the XML procedure runs before the commit. Its
            ' failure therefore rolls back the entire sale.
            Dim bElectronico As Short = funcion.Validar_Tabla("ELECTRONICO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa)
            If bElectronico = 1 Then
                sql = " EXEC dbo.SP_FACTURA_GUARDA_XML " & codInsertado & " "
                Me.cmd.CommandText = sql
                Me.cmd.ExecuteNonQuery()
            End If
            ' This is the only commit. Nothing written above is permanent until it succeeds.
            Me.myTrans.Commit()

        Catch ex As Exception

            ' Shows the full exception text to the user before the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' Rolls back by the transaction's name. A SqlException raised by the rollback
                ' itself is absorbed and the function still returns 0; other exception types
                ' propagate, though Finally still runs.
                Me.myTrans.Rollback("insertarventas")
            Catch sqlEx As SqlException
                If Not Me.myTrans.Connection Is Nothing Then

                    InsertarConDep = 0
                    Exit Function
                End If
            End Try
            ' Zero is the failure result, since a CODVENTA reserved as MAX+1 starting from 0 is
            ' never 0.
            InsertarConDep = 0
            Exit Function
        Finally
            ' Runs after both the commit path and the Exit Function in the Catch block, so the
            ' connection is closed either way.
            Me.cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        ' Reached only after a successful commit, so the caller gets the reserved CODVENTA.
        InsertarConDep = codInsertado

    End Function

    Private Function Parametro(ByVal valor As Object) As String
        Dim nombre As String = "@P" & Me.cmd.Parameters.Count
        Me.cmd.Parameters.AddWithValue(nombre, If(valor, DBNull.Value))
        Return nombre
    End Function

    Private Function ParametroNumero(ByVal valor As String) As String
        ' Expects text already converted to a dot decimal point. For example, "1234.56" becomes
        ' the Decimal 1234.56, while an empty or malformed string throws FormatException, which
        ' rolls back the sale.
        Return Parametro(Decimal.Parse(valor, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture))
    End Function


#End Region

End Class
