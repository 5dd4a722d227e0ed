' Reverses a recorded sale inside one SQL transaction, either by deleting it (EliminarConDep,
' Eliminar) or by keeping the row and marking it cancelled (Anular). It also changes a sale's date
' or seller and lists recent sale codes. Every method works through class-level members it does
' not declare: the connection sqlc opened and closed through ser, the shared command cmd, the sql
' string, the helper funcion and the tables dtEnvase and dtCodigo. Each writing method opens sqlc,
' starts a named transaction, binds cmd to it, runs its statements in order, commits and returns
' True. A caught exception leads to a rollback and, unless the rollback itself fails with a
' non-SQL exception, to a False result.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Funcion

Partial Public Class Ventas

    ''' <summary>
    ''' Deletes sale cod_venta and returns product stock to the branch codDeposito; codigo_sucursal
    ''' is not read here. With estado = 0 it removes the linked cash receipt, restores product and
    ''' client envase quantities, and then deletes the sale. With any other estado it deletes only
    ''' the envase, detail and header rows and touches no stock or cash. The result is True only
    ''' after Commit succeeds.
    ''' </summary>
    Public Function EliminarConDep(ByVal codDeposito As Long, ByVal cod_venta As Long, ByVal codigo_sucursal As Long, _
                      ByVal detalles As DataTable, ByVal detcobranza As DataTable, _
                      ByVal codempresa As Long, ByVal codmoneda As Long, ByVal cotizacion1 As String, _
                      ByVal cotizacion2 As String, ByVal numero As String, ByVal codcomprobante As Long, _
                      ByVal codusuario As Long, ByVal fecha As String, ByVal importes As String, ByVal codcliente As Long, _
                      ByVal estado As Integer) As Boolean
        Dim j As Integer
        Dim cant_stock As String

        ser.Abrir(sqlc)
        ' The transaction name is passed again to Rollback below. cmd must carry both the
        ' connection and this transaction, because SqlClient refuses to run a command on a
        ' connection that has a pending transaction unless the command is enlisted in it.
        Dim tran As SqlTransaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarVentas")
        cmd.Connection = sqlc
        cmd.Transaction = tran

        Try

            If estado = 0 Then

                'SI es ENTREGADA, SE DEBERA ELIMINAR EL INGRESO
                'EN LA TABLA  COBROSCOBRADOS, LUEGO BUSCAR EL FORMADOCOBRO Y ELIMINARLO

                Dim codingreso As Long = funcion.Validar_Tabla_Sin_Empresa("CODINGRESO", "CAJAFACTURASCOBRADAS", "CODVENTA", cod_venta)

                ' codingreso is the cash receipt that CAJAFACTURASCOBRADAS links to this sale. Its
                ' dependent rows (cheques, credit notes, cards, payment forms, the invoice link)
                ' are deleted first, and CAJAINGRESOS is deleted last.
                sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                'FIN DEL DELETEO DE LA COBRANZA

                'SUMARIZO EL STOCK

                sql = ""
                ' cmd is shared by the whole class, so any parameters left from an earlier call
                ' are dropped before the numbered @cantidadN/@codproductoN set is built.
                cmd.Parameters.Clear()
                ' All rows whose product has ACTUALIZARSTOCK = 1 become one batch of UPDATE
                ' statements in a single round trip. The j suffix keeps parameter names unique,
                ' e.g. @cantidad0 and @cantidad1.
                For j = 0 To detalles.Rows.Count - 1
                    ' Only a flag value of exactly 1 counts. Products with any other
                    ' ACTUALIZARSTOCK value are skipped and add neither SQL nor parameters.
                    If funcion.Validar_Tabla("ACTUALIZARSTOCK", "PRODUCTOS", "CODPRODUCTO", detalles.Rows(j).Item("CodProducto"), codempresa) = 1 Then
                        cant_stock = detalles.Rows(j).Item("cantidad")
                        ' The quantity text is read as comma-decimal with dots as thousands
                        ' separators. For example, "1.234,5" becomes "1234,5" and then "1234.5",
                        ' which the invariant parse turns into 1234.5.
                        cant_stock = cant_stock.Replace(".", "") : cant_stock = cant_stock.Replace(",", ".")
                        sql = sql & " UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @cantidad" & j & _
                                    " WHERE CODSUCURSAL = " & codDeposito & " AND CODPRODUCTO = @codproducto" & j & _
                                    " " & vbCrLf
                        ' A quantity that still is not numeric makes Decimal.Parse throw. The
                        ' catch below then rolls back everything already done in this transaction.
                        cmd.Parameters.AddWithValue("@cantidad" & j, Decimal.Parse(cant_stock, CultureInfo.InvariantCulture))
                        cmd.Parameters.AddWithValue("@codproducto" & j, detalles.Rows(j).Item("Codproducto"))
                    End If
                Next
                ' When no row qualified, sql stays empty and nothing runs. Executing an empty
                ' CommandText would raise an exception and abort the deletion.
                If sql <> "" Then cmd.CommandText = sql : cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                'SI TIENE ENVASE DEVOLVER A  STOCK
                sql = ""
                ' The envase rows come from the class field dtEnvase, not from a parameter, so it
                ' must hold this sale's envases before the call. Each row whose ControlarStock is
                ' 1 lowers that client's ENVASECLIENTE balance with its own statement. Because
                ' every statement reuses the same parameter names, the parameters are cleared
                ' before and after each one.
                For j = 0 To dtEnvase.Rows.Count - 1
                    If CInt(dtEnvase.Rows(j).Item("ControlarStock")) = 1 Then

                        cant_stock = dtEnvase.Rows(j).Item("Cantidad")
                        cant_stock = cant_stock.Replace(".", "") : cant_stock = cant_stock.Replace(",", ".")

                        sql = "UPDATE ENVASECLIENTE SET CANTIDAD = CANTIDAD - @cantidad " & vbCrLf & _
                                         "   WHERE CODENVASE = @codenvase " & vbCrLf & _
                                         "   AND CODCLIENTE = " & codcliente
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@cantidad", Decimal.Parse(cant_stock, CultureInfo.InvariantCulture))
                        cmd.Parameters.AddWithValue("@codenvase", dtEnvase.Rows(j).Item("CodEnvase"))
                        cmd.CommandText = sql : cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()

                    End If
                Next
                'SI TIENE ENVASE, DEVOLVER A STOCK

                'ELIMINO EL DETCOBRANZA

                If detcobranza.Rows.Count > 0 Then
                    ' This runs only when the caller passes at least one cobranza row. It then
                    ' deletes every FACTURACOBRAR row of the sale, whatever detcobranza contains.
                    sql = "DELETE FROM FACTURACOBRAR " & _
                                      "WHERE CODVENTA = " & cod_venta & "" : cmd.CommandText = sql : cmd.ExecuteNonQuery()
                End If

                sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTASENVASE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTASDETALLE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                ' This must run before VENTAS is deleted, since the subquery reads the sale's
                ' CODTICKET. ISNULL maps a sale with no ticket to CODTICKET 0, so scale tickets
                ' numbered 0 would be reset too.
                sql = "UPDATE  VENTASBALANZA SET ESTADO = 0 WHERE CODTICKET = (SELECT ISNULL(CODTICKET,0) FROM VENTAS WHERE CODVENTA = " & cod_venta & ")"
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                ' The header goes last, after every table that refers to it by CODVENTA.
                sql = "DELETE FROM VENTAS WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

            Else

                ' In a sale with estado other than 0, no cash, stock, cobranza, presupuesto or
                ' scale rows are touched.
                sql = "DELETE FROM VENTASENVASE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTASDETALLE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTAS WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

            End If

            tran.Commit() : Return True

        Catch ex As Exception
            Try
                ' If the rollback itself throws a SqlException, the method still returns False.
                ' Any other exception type from Rollback propagates to the caller, after Finally
                ' closes the connection.
                tran.Rollback("EliminarVentas")
            Catch exr As SqlException
                If tran.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' This runs on success, failure and propagated exceptions alike, so sqlc is closed
            ' after every call.
            ser.Cerrar(sqlc)
        End Try

    End Function


    ''' <summary>
    ''' Same steps and estado branching as EliminarConDep, except that product stock returns to
    ''' codigo_sucursal. The client envase rows again come from the dtEnvase field.
    ''' </summary>
    Public Function Eliminar(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, _
                    ByVal detalles As DataTable, ByVal detcobranza As DataTable, _
                    ByVal codempresa As Long, ByVal codmoneda As Long, ByVal cotizacion1 As String, _
                    ByVal cotizacion2 As String, ByVal numero As String, ByVal codcomprobante As Long, _
                    ByVal codusuario As Long, ByVal fecha As String, ByVal importes As String, ByVal codcliente As Long, _
                    ByVal estado As Integer) As Boolean
        Dim j As Integer
        Dim cant_stock As String

        ser.Abrir(sqlc)
        Dim tran As SqlTransaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarVentas")
        cmd.Connection = sqlc
        cmd.Transaction = tran

        Try

            ' estado 0 selects the full reversal: cash receipt, product stock, envases, cobranza,
            ' presupuesto and scale ticket. Any other value deletes only envase, detail and header
            ' rows.
            If estado = 0 Then

                'SI es ENTREGADA, SE DEBERA ELIMINAR EL INGRESO
                'EN LA TABLA  COBROSCOBRADOS, LUEGO BUSCAR EL FORMADOCOBRO Y ELIMINARLO

                Dim codingreso As Long = funcion.Validar_Tabla_Sin_Empresa("CODINGRESO", "CAJAFACTURASCOBRADAS", "CODVENTA", cod_venta)

                sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                'FIN DEL DELETEO DE LA COBRANZA

                'SUMARIZO EL STOCK

                ' Only rows whose product has ACTUALIZARSTOCK = 1 get their quantity back.
                sql = ""
                cmd.Parameters.Clear()
                For j = 0 To detalles.Rows.Count - 1
                    If funcion.Validar_Tabla("ACTUALIZARSTOCK", "PRODUCTOS", "CODPRODUCTO", detalles.Rows(j).Item("CodProducto"), codempresa) = 1 Then
                        cant_stock = detalles.Rows(j).Item("cantidad")
                        cant_stock = cant_stock.Replace(".", "") : cant_stock = cant_stock.Replace(",", ".")
                        ' The row index j, not a running count, suffixes the parameter names, so
                        ' skipped rows leave gaps. For example, rows 0 and 2 yield @cantidad0 and
                        ' @cantidad2.
                        sql = sql & " UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @cantidad" & j & _
                                    " WHERE CODSUCURSAL = " & codigo_sucursal & " AND CODPRODUCTO = @codproducto" & j & _
                                    " " & vbCrLf
                        cmd.Parameters.AddWithValue("@cantidad" & j, Decimal.Parse(cant_stock, CultureInfo.InvariantCulture))
                        cmd.Parameters.AddWithValue("@codproducto" & j, detalles.Rows(j).Item("Codproducto"))
                    End If
                Next
                ' All qualifying stock updates are sent as one batched command. Skipping it when
                ' sql is empty avoids an exception on an empty CommandText.
                If sql <> "" Then cmd.CommandText = sql : cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                'SI TIENE ENVASE DEVOLVER A  STOCK
                sql = ""
                ' Each controlled envase lowers the client's ENVASECLIENTE count for codcliente;
                ' the product table is not changed here.
                For j = 0 To dtEnvase.Rows.Count - 1
                    If CInt(dtEnvase.Rows(j).Item("ControlarStock")) = 1 Then

                        cant_stock = dtEnvase.Rows(j).Item("Cantidad")
                        cant_stock = cant_stock.Replace(".", "") : cant_stock = cant_stock.Replace(",", ".")

                        sql = "UPDATE ENVASECLIENTE SET CANTIDAD = CANTIDAD - @cantidad " & vbCrLf & _
                                         "   WHERE CODENVASE = @codenvase " & vbCrLf & _
                                         "   AND CODCLIENTE = " & codcliente
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@cantidad", Decimal.Parse(cant_stock, CultureInfo.InvariantCulture))
                        cmd.Parameters.AddWithValue("@codenvase", dtEnvase.Rows(j).Item("CodEnvase"))
                        cmd.CommandText = sql : cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()

                    End If
                Next
                'SI TIENE ENVASE, DEVOLVER A STOCK

                'ELIMINO EL DETCOBRANZA

                If detcobranza.Rows.Count > 0 Then
                    sql = "DELETE FROM FACTURACOBRAR " & _
                                      "WHERE CODVENTA = " & cod_venta & "" : cmd.CommandText = sql : cmd.ExecuteNonQuery()
                End If

                sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTASENVASE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTASDETALLE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                ' The scale ticket is reopened through the VENTAS row, so this has to precede that
                ' row's deletion.
                sql = "UPDATE  VENTASBALANZA SET ESTADO = 0 WHERE CODTICKET = (SELECT ISNULL(CODTICKET,0) FROM VENTAS WHERE CODVENTA = " & cod_venta & ")"
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTAS WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

            Else

                sql = "DELETE FROM VENTASENVASE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTASDETALLE WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                sql = "DELETE FROM VENTAS WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

            End If

            tran.Commit() : Return True

        Catch ex As Exception
            Try
                tran.Rollback("EliminarVentas")
            Catch exr As SqlException
                If tran.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Cancels sale cod_venta without deleting its header. It detaches gift cards, deletes the cash
    ''' receipt and dependent rows, returns product and envase stock to codigo_sucursal, and removes
    ''' cobranza and presupuesto rows. It then stamps VENTAS with the cancellation reason, ESTADO =
    ''' 1 and no CODTRANSFERENCIA. Unlike the delete methods, it has no estado branch and reads
    ''' envases from the detEnvase parameter.
    ''' </summary>
    Public Function Anular(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, _
                     ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal detEnvase As DataTable, _
                     ByVal codcomprobante As Long, _
                     ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, _
                     ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, _
                     ByVal codCliente As Long, ByVal clientes As String, ByVal importes As String, _
                     ByVal codusuario As Long, ByVal codmotanu As String, Optional ByVal cantTDJ As Integer = 0, _
                     Optional ByVal cantTDJVentas As Integer = 0, Optional ByVal dtTarjetaRegalo As DataTable = Nothing) As Boolean

        Dim j As Integer
        ser.Abrir(sqlc)
        Dim tran As SqlTransaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "AnularVentas")
        cmd.Connection = sqlc
        cmd.Transaction = tran
        Dim cant_stock As String

        Dim CodProES As Long
        Dim codenvase As String = ""

        Try

            ' The receipt code is looked up before anything is deleted, because the gift-card and
            ' cash statements below all filter by it.
            Dim codingreso As Long = funcion.Validar_Tabla_Sin_Empresa("CODINGRESO", "CAJAFACTURASCOBRADAS", "CODVENTA", cod_venta)

            ' Gift cards used as payment stay in TARJETAREGALO but lose their link to the receipt,
            ' which is deleted a few statements later.
            If cantTDJ > 0 Then
                sql = "UPDATE TARJETAREGALO SET CODINGRESO = NULL " & _
                                 "WHERE CODINGRESO = " & codingreso & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()
            End If


            ' Gift cards sold in this sale are unlinked and their validity and sale date cleared.
            ' When cantTDJVentas is above 0, dtTarjetaRegalo must be supplied: with the default
            ' Nothing, the Rows access throws and the whole cancellation rolls back.
            If cantTDJVentas > 0 Then
                sql = "UPDATE TARJETAREGALO SET CODVENTA = NULL, CODDEBITO = NULL, VALIDEZ = NULL, FECHAVENTA = NULL " & _
                                 "WHERE CODVENTA = " & cod_venta & " "
                cmd.CommandText = sql : cmd.ExecuteNonQuery()

                If dtTarjetaRegalo.Rows.Count > 0 Then
                    Dim iTDR, xTDR As Integer
                    xTDR = 0
                    iTDR = dtTarjetaRegalo.Rows.Count - 1
                    For xTDR = 0 To iTDR
                        Dim CodDebitoTDR As Long = 0
                        ' Each listed card's CodDebito converts implicitly to Long. That debit row
                        ' is then removed from DEBITOS, one statement per card.
                        CodDebitoTDR = dtTarjetaRegalo.Rows(xTDR).Item("CodDebito")
                        sql = "DELETE FROM DEBITOS WHERE CODDEBITO =  " & CodDebitoTDR & " "
                        cmd.CommandText = sql : cmd.ExecuteNonQuery()
                    Next
                End If
            End If
            '------------------------------------------------------------------------------------------------------------------------


            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codingreso & " "
            ' Same dependent-first order as in the delete methods, ending with CAJAINGRESOS.
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codingreso & " "
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codingreso & " "
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codingreso & " "
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codingreso & " "
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codingreso & " "
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            sql = ""
            cmd.Parameters.Clear()
            ' Product stock is returned to codigo_sucursal whatever the sale's estado, batched as
            ' in Eliminar: only rows whose product has ACTUALIZARSTOCK = 1.
            For j = 0 To detalles.Rows.Count - 1

                If funcion.Validar_Tabla("ACTUALIZARSTOCK", "PRODUCTOS", "CODPRODUCTO", detalles.Rows(j).Item("CodProducto"), codempresa) = 1 Then
                    cant_stock = detalles.Rows(j).Item("cantidad")
                    cant_stock = cant_stock.Replace(".", "") : cant_stock = cant_stock.Replace(",", ".")
                    sql = sql & " UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @cantidad" & j & _
                                " WHERE CODSUCURSAL = " & codigo_sucursal & " AND CODPRODUCTO = @codproducto" & j & _
                                " " & vbCrLf
                    cmd.Parameters.AddWithValue("@cantidad" & j, Decimal.Parse(cant_stock, CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("@codproducto" & j, detalles.Rows(j).Item("Codproducto"))
                End If
            Next
            If sql <> "" Then cmd.CommandText = sql : cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            'SI TIENE ENVASE DEVOLVER A  STOCK

            sql = ""
            ' A controlled envase is moved from the client back to the branch. Its quantity is
            ' subtracted from ENVASECLIENTE, and the same quantity is added to the product the
            ' envase maps to, when there is one.
            For j = 0 To detEnvase.Rows.Count - 1

                'Pregunto si ese tipo de envase controla stock
                'Si controla stock resto de la tabla ENVASECLIENTE

                If CInt(detEnvase.Rows(j).Item("ControlarStock")) = 1 Then

                    cant_stock = detEnvase.Rows(j).Item("Cantidad")
                    cant_stock = cant_stock.Replace(".", "") : cant_stock = cant_stock.Replace(",", ".")

                    sql = "UPDATE ENVASECLIENTE SET CANTIDAD = CANTIDAD - @cantidad " & vbCrLf & _
                                     "   WHERE CODENVASE = @codenvase " & vbCrLf & _
                                     "   AND CODCLIENTE = " & codCliente
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@cantidad", Decimal.Parse(cant_stock, CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("@codenvase", detEnvase.Rows(j).Item("CodEnvase"))
                    cmd.CommandText = sql : cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    ' A result of 0 is treated as "this envase has no product". In that case no
                    ' product stock changes and only the envase number is recorded in codenvase.
                    CodProES = funcion.Validar_Tabla_Sin_Empresa("CODPRODUCTO", "ENVASE", "CODENVASE", detEnvase.Rows(j).Item("CodEnvase"))

                    If CodProES <> 0 Then

                        ' The quantity is the same cant_stock already normalised for
                        ' ENVASECLIENTE. For example, a row of "3" gives -3 for the client and +3
                        ' for the mapped product at codigo_sucursal.
                        sql = "" : sql = sql & " UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @cantidad" & _
                                            " WHERE CODSUCURSAL = " & codigo_sucursal & " AND CODPRODUCTO = " & _
                                            CodProES & " " & vbCrLf
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@cantidad", Decimal.Parse(cant_stock, CultureInfo.InvariantCulture))
                        cmd.CommandText = sql : cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    Else
                        ''necesito saber cual es el ENVASE
                        If codenvase.IndexOf(detEnvase.Rows(j).Item("NumEnvase").ToString.Trim) <= 0 Then
                            codenvase = codenvase & " " & detEnvase.Rows(j).Item("NumEnvase").ToString.Trim & ","
                        End If
                    End If

                End If
            Next

            'ELIMINO EL DETCOBRANZA

            If detcobranza.Rows.Count > 0 Then
                ' As in the delete methods, this deletes all FACTURACOBRAR rows of the sale when
                ' any cobranza row was passed.
                sql = "DELETE FROM FACTURACOBRAR " & _
                                  "WHERE CODVENTA = " & cod_venta & "" : cmd.CommandText = sql : cmd.ExecuteNonQuery()
            End If

            sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            '****************************************************************************************

            sql = "UPDATE VENTAS SET CODMOTIVO = @codmotivo where CODVENTA = " & cod_venta & " "
            ' codmotanu is sent as a parameter while cod_venta is concatenated, so the parameters
            ' are cleared around this one statement.
            cmd.Parameters.Clear()
            ' A Nothing reason is stored as an empty string rather than as NULL.
            cmd.Parameters.AddWithValue("@codmotivo", If(codmotanu, ""))
            cmd.CommandText = sql : cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' ESTADO 1 is what marks the sale as cancelled here. The row stays, so queries that
            ' filter on ESTADO still see it.
            sql = "UPDATE VENTAS SET ESTADO = 1 WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            ' The sale's transfer link is cleared in the same transaction, so it commits or rolls
            ' back together with the stock and cash changes.
            sql = "UPDATE VENTAS SET CODTRANSFERENCIA = NULL WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql : cmd.ExecuteNonQuery()

            tran.Commit() : Return True

        Catch ex As Exception
            Try
                ' On rollback failure the result is the same False as with a successful rollback.
                ' Only the exception type decides whether anything propagates.
                tran.Rollback("AnularVentas")
            Catch exr As SqlException
                If tran.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Changes a single field of sale cod_venta in its own transaction: FECHAVENTA when tipo is 0,
    ''' or CODVENDEDOR when tipo is 1. The other parameters take no part in either update.
    ''' </summary>
    Public Function CambiarDatos(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, _
                     ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, _
                     ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
                     ByVal fecha As String, ByVal clientes As String, _
                     ByVal importes As String, ByVal codusuario As Long, ByVal vendedor As Long, _
                     ByVal fechanueva As String, ByVal vendedornuevo As Long, ByVal tipo As Integer) As Boolean

        ser.Abrir(sqlc)
        Dim tran As SqlTransaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "Cambiar")
        cmd.Connection = sqlc : cmd.Transaction = tran
        Dim huboCambio As Integer

        Dim tipostr As String
        Try

            sql = ""
            cmd.Parameters.Clear()
            ' The new date travels as a string parameter, and a Nothing date is sent as an empty
            ' string. The seller code is concatenated as a number.
            If tipo = 0 Then
                sql = "UPDATE VENTAS SET FECHAVENTA = @fechanueva WHERE CODVENTA = " & cod_venta & " "
                cmd.Parameters.AddWithValue("@fechanueva", If(fechanueva, ""))
            ElseIf tipo = 1 Then
                sql = "UPDATE VENTAS SET CODVENDEDOR = " & vendedornuevo & " WHERE CODVENTA = " & cod_venta & " "
            End If
            ' For a tipo other than 0 or 1, sql is still empty and ExecuteNonQuery throws. The
            ' catch then rolls back and the method returns False.
            cmd.CommandText = sql : cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            Dim tipodato As String
            If tipo = 0 Then
                tipodato = "FECHA"
            Else
                tipodato = "VENDEDOR"
            End If

            ' The result is True only when the single update has been committed.
            tran.Commit() : Return True

        Catch ex As Exception
            Try
                tran.Rollback("Cambiar")
            Catch exr As SqlException
                If tran.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally : ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Returns the codes of up to 50 most recent sales of the company with the given tipoPrecio,
    ''' highest CODVENTA first, excluding ESTADO 5. No transaction is started because it only reads.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long, ByVal tipoPrecio As Integer) As DataTable

        ' dtCodigo is a class field, so every call empties the same table instance. Its columns
        ' stay, and the next Fill appends into it.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)

        ' Company and price type are numeric and concatenated into the text. TOP 50 together with
        ' ORDER BY DESC keeps the newest codes.
        sql = "SELECT TOP 50 CODVENTA AS CODVENTA FROM VENTAS " & _
                          " WHERE CODEMPRESA = " & codigo_empresa & " " & _
                          " AND ESTADO <> 5 " & _
                          " AND TIPOPRECIO = " & tipoPrecio & " " & _
                          " ORDER BY CODVENTA DESC "

        Try
            ' The shared cmd is reused as is. Any Parameters or Transaction left on it by an
            ' earlier call are not reset here.
            cmd.CommandText = sql : cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            ' Fill opens nothing itself because sqlc is already open. On an error the exception is
            ' swallowed, and the table keeps whatever rows were loaded, possibly none.
            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' The caller receives the shared dtCodigo instance itself. A later call will clear and
        ' refill that same table.
        Return dtCodigo

    End Function


End Class
