' Saves a complete sale in one SQL Server transaction and returns its new CODVENTA, or 0 when any
' step fails and the work is rolled back. Insertar first runs a batch that reserves the sale key
' and voucher number and writes the VENTAS header. It then reuses that key for every child row:
' line items with optional branch stock changes, receivable installments, linked quotes, container
' movements and an optional scale ticket. Cash sales with a till number also get a till income
' with its payment forms, cheques, cards and credit notes. Every statement goes through the shared
' cmd on sqlc under myTrans, so parameters are cleared before each command and a reader is closed
' before the next one runs. Amounts arrive as locale text with dots for thousands and commas for
' decimals; each is rewritten to invariant form and passed through ValorNumerico, which parses it
' into a Decimal or maps Nothing, DBNull and the text NULL to DBNull.
Imports System.Data.SqlClient

Partial Public Class Ventas

    ''' <summary>
    ''' Returns the committed CODVENTA, or 0 after any exception. detalles, detcobranza,
    ''' dtPresupuestoVenta and dtEnvase must not be Nothing because their Rows are always read. The
    ''' four optional payment tables are read only when modalidad is "0" and numcaja is above 0, and
    ''' then all four must be supplied. cantCero is the digit width of the order part of NUMVENTA.
    ''' </summary>
    Public Function Insertar(ByVal codSucursalPertenece As Int64, ByVal codMoneda As Int64, ByVal codUsuario As Int64, _
                             ByVal codEmpresa As Int64, ByVal codSucursal As Int32, ByVal numsucursal As String, ByVal codCliente As Int64, _
                             ByVal codComprobante As Int32, ByVal numVenta As String, ByVal numVentaTimbrado As String, ByVal fechaVenta As Date, _
                             ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, _
                             ByVal total_gravada As String, ByVal total_iva As String, ByVal total_descuento As String, ByVal porcendescuento As String, _
                             ByVal codvendedor As Integer, ByVal estado As Integer, ByVal tipoVenta As String, ByVal detalles As DataTable, _
                             ByVal detcobranza As DataTable, ByVal modalidad As String, ByVal DirEnvio As String, ByVal codigo_ip As String, ByVal dtPresupuestoVenta As DataTable, ByVal dtEnvase As DataTable, ByVal tipoPrecio As Integer, ByVal PuntoExpedicion As String, ByVal CodSucursalTimbrado As String, ByVal IVA_VENTAS As String, ByVal IRE_VENTAS As String, ByVal IRP_RSP_VENTAS As String, ByVal NOIMPUTA_VENTAS As String, ByVal codveh As String, ByVal codchofer As String, Optional dtFormaCobro As System.Data.DataTable = Nothing, Optional dtTarjeta As System.Data.DataTable = Nothing, Optional dtCheque As System.Data.DataTable = Nothing, Optional dtNotaCredito As System.Data.DataTable = Nothing, Optional ByVal vuelto As String = "0", Optional ByVal numcaja As String = "0", Optional ByVal cantCero As Integer = 7, Optional ByVal codticket As Int64 = 0) As Int64


        'CODIGO INGRESO
        Dim codigoingreso As Int64
        ' Receives CODVENTA from the header batch and stays 0 if that batch returns no row; every
        ' child insert embeds it as the sale key.
        Dim codigo As Int64
        Dim cod As Integer
        Dim ctrlEliminar As Integer

        ' The named ReadCommitted transaction covers the header, all child rows and the optional
        ' XML procedure, so they are committed or rolled back as one unit; the Catch rolls back by
        ' the same name.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "insertarventas")
        ' cmd is reused for every statement below, so it keeps this connection and transaction
        ' throughout and its parameter list is cleared before each new command text.
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Dim nrotimbrado As String = ""

        Dim Prec, PrecNeto, PrecLista As String
        Dim cant, cantmin, cantenv, cantveta, descontarDeducible As String
        Dim i As Integer
        Dim dr1 As SqlDataReader
        Dim fila As DataRow
        Dim centinela As Integer
        Dim comprobante As String
        Dim NumeroComprobante As String
        Dim comprobante1 As String

        Dim porcComi As String
        Dim CodMonedaProducto As String
        Dim PorDesc As String
        Dim PorIva As String
        Dim CostoUlt As String
        Dim CostoProm As String

        Dim cantdescobrar As String
        Dim Ss As String
        Dim i1 As Integer
        Dim CodDetalleVenta As String
        Dim CantCoti As String

        Dim PrecCoti As String

        Dim Minimo As String

        Dim DescCoti As String

        Dim PorIvaCoti As String
        Dim cantBruta, cantMinima, cantEnvase, cantVent As String
        Dim Cont As Integer
        Dim Final As String
        Dim LineaNumero As Integer
        Dim lote As String

        Dim CodProducto As String
        Dim PorcenComi As String

        Dim CodDetFacturasAcreedores As String

        Dim cantidad As String

        Dim CodDetalleCobrar As String
        Dim CantidadEnvase As String
        Dim Peso As String
        Dim Era As String

        Dim StockSucursal As String
        Dim Cantidades As String
        Dim x1 As Integer
        Dim fecha1 As String
        Dim CantOtros As String
        Dim CodEnvase As String
        Dim Fechax As Date

        Dim CadenaContable As String
        Dim importe As String

        Dim MontoDetalles As Int64
        Dim desc As Decimal
        Dim AcuPrec5 As Decimal
        Dim pesoDeducible As Decimal

        Dim Descontar As Decimal
        Dim r As DataRow
        Dim cant100 As Decimal = 100

        Dim CodigoFormaCobro As String
        Dim CodigoCheque, CodigoTicket As Int64
        Dim montoCobrar As Decimal

        Dim Cot As String
        Dim CotD As String
        Dim impor As String
        Dim Importe1 As String

        Dim totalIgy As Decimal = 0
        Dim pos As Integer

        pesoDeducible = 0

        ' A vehicle given as Nothing, blank or "0" becomes the text NULL, which ValorNumerico
        ' turns into DBNull so CODVEHICULO is stored as NULL; any other value must parse as a
        ' number.
        If codveh = Nothing Then
            codveh = "NULL"
        Else
            ' Trim makes a code of only spaces count as blank.
            If codveh.Trim() = "" Or codveh.Trim() = "0" Then
                codveh = "NULL"
            End If
        End If

        ' The driver code gets the same treatment, so an empty or "0" driver ends as a NULL
        ' CODCHOFER.
        If codchofer = Nothing Then
            codchofer = "NULL"
        Else
            If codchofer.Trim() = "" Or codchofer.Trim() = "0" Then
                codchofer = "NULL"
            End If
        End If

        ' Any exception from here to the commit lands in the Catch, which rolls back and returns
        ' 0. That includes a FormatException from ValorNumerico on non-numeric text.
        Try


            ' This batch reserves both keys in one round trip. CODVENTA is MAX+1 over VENTAS, read
            ' under a lock kept until the commit, so a terminal saving at the same time waits and
            ' takes the next one. The order number starts at DETPC.ULTIMO+1, or 1 when no row
            ' matches. The loop then moves past any number already used by this branch and voucher
            ' type in the sale's month and year.
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & _
                        "@CONDICION INTEGER, " & vbCrLf & _
                        "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & _
                        "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & _
                        "@NUMORDEN NUMERIC(18), " & vbCrLf & _
                        "@TIMBRADO VARCHAR(25), " & vbCrLf & _
                        "@CODIGO AS NUMERIC(18), " & vbCrLf & _
                        "@NUMSUCURSAL AS CHAR(3) " & vbCrLf & _
                        "SET @CODIGO = (SELECT ISNULL(MAX(CODVENTA), 0) + 1 FROM VENTAS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                        "SET @NUMSUCURSAL = @P_NUMSUCURSAL" & vbCrLf & _
                        "SET @TIMBRADO = (SELECT NROTIMBRADO FROM DETPC WHERE CODCOMPROBANTE = " & codComprobante & " AND CODSUCURSAL= " & codSucursal & " AND IP = @P_IP) " & vbCrLf & _
                        "SET @CONDICION = 10 " & vbCrLf & _
                        "SET @NUMORDEN = ISNULL((SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D " & vbCrLf & _
                        "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                        "AND D.CODSUCURSAL = " & codSucursalPertenece & " " & vbCrLf & _
                        "AND D.IP = @P_IP " & vbCrLf & _
                        "AND D.CODCOMPROBANTE = " & codComprobante & "), 1) " & vbCrLf & _
                        "WHILE @CONDICION = 10 " & vbCrLf & _
                        "	BEGIN " & vbCrLf & _
                        "       SET @NUMEROCOMPROBANTE1 = @P_SUCTIMBRADO + @P_PUNTOEXP + REPLICATE('0', " & cantCero & " - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbCrLf & _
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
                        "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA, DIRENVIO, TIPOPRECIO, NROTIMBRADO, " & vbCrLf & _
                        "                    IMPUTAIVA,	IMPUTAIRE,	IMPUTAIRP_RSP,	NOIMPUTA, CODVEHICULO, CODCHOFER) " & vbCrLf & _
                        "VALUES (@CODIGO," & codMoneda & ", " & codUsuario & ", " & vbCrLf & _
                        codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & vbCrLf & _
                        codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, '" & fechaVenta & "', " & vbCrLf & _
                        "@P_PORCDESCUENTO, " & codvendedor & ", @P_TIPOVENTA, " & vbCrLf & _
                        "@P_COTIZACION1, @P_COTIZACION2, @P_MODALIDAD, " & vbCrLf & _
                        "@P_TOTALEXENTA, @P_TOTALGRAVADA, @P_TOTALIVA, " & vbCrLf & _
                        "@P_TOTALDESCUENTO, " & estado & ", GETDATE(), @P_DIRENVIO, " & tipoPrecio & ", ISNULL(RTRIM(@TIMBRADO),'') " & vbCrLf & _
                       ", @P_IMPUTAIVA, @P_IMPUTAIRE, @P_IMPUTAIRP_RSP, @P_NOIMPUTA, @P_CODVEHICULO, @P_CODCHOFER) " & vbCrLf & _
                        "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
                        "WHERE IP = @P_IP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                        "AND CODSUCURSAL = " & codSucursalPertenece & " AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & _
                        "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            ' Worked number: with @P_SUCTIMBRADO 001, @P_PUNTOEXP 002, cantCero 7 and @NUMORDEN
            ' 45, the candidate is 001, 002, five zeros and 45, giving 0010020000045. If that
            ' number is already taken, 46 is tried next. NUMVENTA gets the full string,
            ' NUMVENTATIMBRADO the bare order number, and DETPC.ULTIMO is set to the order number
            ' taken.
            cmd.Parameters.Clear()
            ' Text values fall back to an empty string when Nothing, so the voucher prefix and the
            ' DETPC match on IP always get a string.
            cmd.Parameters.AddWithValue("@P_NUMSUCURSAL", If(numsucursal, ""))
            cmd.Parameters.AddWithValue("@P_IP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@P_SUCTIMBRADO", If(CodSucursalTimbrado, ""))
            cmd.Parameters.AddWithValue("@P_PUNTOEXP", If(PuntoExpedicion, ""))
            cmd.Parameters.AddWithValue("@P_MODALIDAD", If(modalidad, ""))
            cmd.Parameters.AddWithValue("@P_DIRENVIO", If(DirEnvio, ""))
            ' Header numbers are passed to ValorNumerico as given, without the dot and comma
            ' rewriting used for detail rows, so they must already be invariant text such as
            ' 1234.5, or NULL.
            cmd.Parameters.AddWithValue("@P_PORCDESCUENTO", ValorNumerico(porcendescuento))
            cmd.Parameters.AddWithValue("@P_TIPOVENTA", ValorNumerico(tipoVenta))
            cmd.Parameters.AddWithValue("@P_COTIZACION1", ValorNumerico(cotizacion1))
            cmd.Parameters.AddWithValue("@P_COTIZACION2", ValorNumerico(cotizacion2))
            cmd.Parameters.AddWithValue("@P_TOTALEXENTA", ValorNumerico(total_exenta))
            cmd.Parameters.AddWithValue("@P_TOTALGRAVADA", ValorNumerico(total_gravada))
            cmd.Parameters.AddWithValue("@P_TOTALIVA", ValorNumerico(total_iva))
            cmd.Parameters.AddWithValue("@P_TOTALDESCUENTO", ValorNumerico(total_descuento))
            cmd.Parameters.AddWithValue("@P_IMPUTAIVA", ValorNumerico(IVA_VENTAS))
            cmd.Parameters.AddWithValue("@P_IMPUTAIRE", ValorNumerico(IRE_VENTAS))
            cmd.Parameters.AddWithValue("@P_IMPUTAIRP_RSP", ValorNumerico(IRP_RSP_VENTAS))
            cmd.Parameters.AddWithValue("@P_NOIMPUTA", ValorNumerico(NOIMPUTA_VENTAS))
            cmd.Parameters.AddWithValue("@P_CODVEHICULO", ValorNumerico(codveh))
            cmd.Parameters.AddWithValue("@P_CODCHOFER", ValorNumerico(codchofer))
            cmd.CommandText = sql

            ' The batch ends with a single SELECT of the new key and voucher number. The reader is
            ' closed before any further command runs on the shared connection.
            dr = cmd.ExecuteReader()

            If dr.HasRows Then
                dr.Read()
                ' codigo becomes the parent key of every later insert; the NUMERO read alongside
                ' it is kept in comprobante1.
                codigo = dr.Item("CODIGO")
                comprobante1 = dr.Item("NUMERO")
                dr.Close()
            End If
            cmd.Parameters.Clear()

            ' First day of the sale's month as day/month/year text; for month 3 it is 01/3/
            ' followed by the year. SQL Server parses it only when a new PRODUCTOSUCURSAL row
            ' needs an ULTIMOINVENTARIO.
            Dim fechaStock As String = "01/" & fechaVenta.Month & "/" & fechaVenta.Year

            Dim listaLote As String
            'DETALLE DE VENTA
            For i = 0 To detalles.Rows.Count - 1
                ' Each detail row runs as its own batch with a fresh DECLARE, so the variables
                ' never clash between rows; @CODSUCURSAL is the selling branch whose stock may
                ' change.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18), @CODSUCURSAL NUMERIC(18) " & vbCrLf


                ' Quantities, prices, costs and percentages come in locale form. Removing the dots
                ' and then turning the comma into a dot gives invariant text: 1.234,50 becomes
                ' 1234,50 and then 1234.50, which ValorNumerico parses as 1234.50.
                cantBruta = detalles.Rows(i).Item("CantidadBruta")
                cantBruta = cantBruta.Replace(".", "")
                cantBruta = cantBruta.Replace(",", ".")

                cantMinima = detalles.Rows(i).Item("CantidadMinima")
                cantMinima = cantMinima.Replace(".", "")
                cantMinima = cantMinima.Replace(",", ".")

                cantEnvase = detalles.Rows(i).Item("CantidadEnvase")
                cantEnvase = cantEnvase.Replace(".", "")
                cantEnvase = cantEnvase.Replace(",", ".")

                cantVent = detalles.Rows(i).Item("Cantidad")
                cantVent = cantVent.Replace(".", "")
                cantVent = cantVent.Replace(",", ".")


                ' Prices and costs follow the same rewriting, so the text must use the comma as
                ' its decimal mark; an invariant 12.5 would lose its dot and become 125.
                Prec = detalles.Rows(i).Item("PrecioVentaBruto")
                Prec = Prec.Replace(".", "")
                Prec = Prec.Replace(",", ".")

                PrecNeto = detalles.Rows(i).Item("PrecioVentaNeto")
                PrecNeto = PrecNeto.Replace(".", "")
                PrecNeto = PrecNeto.Replace(",", ".")

                PrecLista = detalles.Rows(i).Item("PrecioVentaLista")
                PrecLista = PrecLista.Replace(".", "")
                PrecLista = PrecLista.Replace(",", ".")

                CostoProm = detalles.Rows(i).Item("CostoPromedio")
                CostoProm = CostoProm.Replace(".", "")
                CostoProm = CostoProm.Replace(",", ".")

                CostoUlt = detalles.Rows(i).Item("UltimoCosto")
                CostoUlt = CostoUlt.Replace(".", "")
                CostoUlt = CostoUlt.Replace(",", ".")

                PorIva = detalles.Rows(i).Item("PorIva")
                PorIva = PorIva.Replace(".", "")
                PorIva = PorIva.Replace(",", ".")

                PorDesc = detalles.Rows(i).Item("PorDesc")
                PorDesc = PorDesc.Replace(".", "")
                PorDesc = PorDesc.Replace(",", ".")

                porcComi = detalles.Rows(i).Item("PorcenComi")
                porcComi = porcComi.Replace(".", "")
                porcComi = porcComi.Replace(",", ".")


                sql = sql & "SET @CODPRODUCTO = @P_CODPRODUCTO " & vbCrLf & _
                            "SET @CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                            "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, " & _
                            "CANTIDADBRUTA, CANTIDADMINIMA, CANTIDADENVASE, CANTIDADVENTA, " & _
                            "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, " & _
                            "COSTOPROMEDIO,COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO) " & _
                            "VALUES (@CODPRODUCTO, " & codigo & ", @P_CODMONEDA, " & _
                            "@P_CANTIDADBRUTA, @P_CANTIDADMINIMA, @P_CANTIDADENVASE, " & _
                            "@P_CANTIDADVENTA, @P_PRECIOVENTABRUTO, @P_PRECIOVENTANETO, @P_PRECIOVENTALISTA, @P_COSTOPROMEDIO, @P_COSTOULTIMO, " & _
                            "@P_IVA, @P_DESC, @P_PORCENCOMI, @P_LINEANUMERO)" & vbCrLf

                cmd.Parameters.Clear()
                ' Product and currency codes skip the separator rewriting; a numeric column value
                ' is sent unchanged and text is parsed by ValorNumerico.
                cmd.Parameters.AddWithValue("@P_CODPRODUCTO", ValorNumerico(detalles.Rows(i).Item("CodProducto")))
                cmd.Parameters.AddWithValue("@P_CODMONEDA", ValorNumerico(detalles.Rows(i).Item("CodMonedaProducto")))
                cmd.Parameters.AddWithValue("@P_CANTIDADBRUTA", ValorNumerico(cantBruta))
                cmd.Parameters.AddWithValue("@P_CANTIDADMINIMA", ValorNumerico(cantMinima))
                cmd.Parameters.AddWithValue("@P_CANTIDADENVASE", ValorNumerico(cantEnvase))
                cmd.Parameters.AddWithValue("@P_CANTIDADVENTA", ValorNumerico(cantVent))
                cmd.Parameters.AddWithValue("@P_PRECIOVENTABRUTO", ValorNumerico(Prec))
                cmd.Parameters.AddWithValue("@P_PRECIOVENTANETO", ValorNumerico(PrecNeto))
                cmd.Parameters.AddWithValue("@P_PRECIOVENTALISTA", ValorNumerico(PrecLista))
                cmd.Parameters.AddWithValue("@P_COSTOPROMEDIO", ValorNumerico(CostoProm))
                cmd.Parameters.AddWithValue("@P_COSTOULTIMO", ValorNumerico(CostoUlt))
                cmd.Parameters.AddWithValue("@P_IVA", ValorNumerico(PorIva))
                cmd.Parameters.AddWithValue("@P_DESC", ValorNumerico(PorDesc))
                cmd.Parameters.AddWithValue("@P_PORCENCOMI", ValorNumerico(porcComi))
                ' LINEANUMERO is taken from the row's Lin column.
                cmd.Parameters.AddWithValue("@P_LINEANUMERO", ValorNumerico(detalles.Rows(i).Item("Lin")))


                'FECHA STOCK 
                If funcion.Validar_Tabla("ACTUALIZARSTOCK", "PRODUCTOS", "CODPRODUCTO", detalles.Rows(i).Item("CodProducto"), codEmpresa) = 1 Then

                    ' Stock moves only for products where Validar_Tabla returns 1 for
                    ' ACTUALIZARSTOCK. The sold quantity is subtracted from the branch row, or a
                    ' new row starts at its negative. Selling 3 units turns a stock of 10 into 7;
                    ' with no row, the branch starts at -3 with STOCKINICIAL 0.
                    sql = sql & " IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                    "BEGIN " & _
                    "   UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @P_CANTIDADVENTA " & _
                    "   WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                    " END " & vbCrLf & _
                        "ELSE BEGIN " & _
                    "   INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, " & _
                    "   STOCKINICIAL, ULTIMOINVENTARIO,FECGRA) " & _
                    "   VALUES(@CODPRODUCTO,@CODSUCURSAL,- @P_CANTIDADVENTA, 0, '" & fechaStock & "', GETDATE()) " & _
                    "END " & vbCrLf

                End If

                ' The detail insert and any stock change for this row run together as one batch
                ' with this row's parameters.
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next


            sql = ""
            ' Each installment becomes a FACTURACOBRAR row whose SALDOCUOTA starts equal to
            ' IMPORTECUOTA. An empty detcobranza leaves the sale with no receivable rows.
            For i = 0 To detcobranza.Rows.Count - 1


                ' Installment amounts are rewritten from locale form just like the detail values.
                importe = detcobranza.Rows(i).Item("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")

                sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & _
                            "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & _
                                                "VALUES (" & codigo & ", @P_CUOTA, " & codUsuario & ", " & _
                                                "" & codEmpresa & ", @P_VENCIMIENTO, @P_IMPORTE, " & _
                                            "@P_IMPORTE, GETDATE()) "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@P_CUOTA", ValorNumerico(detcobranza.Rows(i).Item("CUOTA")))
                ' The due date is sent as text, so SQL Server converts it using its own date
                ' settings.
                cmd.Parameters.AddWithValue("@P_VENCIMIENTO", detcobranza.Rows(i).Item("VENCIMIENTO").ToString())
                cmd.Parameters.AddWithValue("@P_IMPORTE", ValorNumerico(importe))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next


            sql = ""
            ' Links the sale to each quote listed in dtPresupuestoVenta through its
            ' CODPRESUPUESTOVENTA value.
            For i = 0 To dtPresupuestoVenta.Rows.Count - 1
                sql = "INSERT INTO VENTASPRESUPUESTO(CODVENTA, CODPRESUPUESTO) VALUES(" & codigo & ", @P_CODPRESUPUESTO)"

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@P_CODPRESUPUESTO", ValorNumerico(dtPresupuestoVenta.Rows(i).Item("CODPRESUPUESTOVENTA")))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next

            'INSERTAR ENVASES

            Dim NumContado, CodVDetalleVenta As String
            NumContado = ""

            sql = ""
            ' Every container row is written to VENTASENVASE; its quantity and weight get the same
            ' locale rewriting as the detail rows.
            For j As Integer = 0 To dtEnvase.Rows.Count - 1

                cantVent = dtEnvase.Rows(j).Item("Cantidad")
                cantVent = cantVent.Replace(".", "")
                cantVent = cantVent.Replace(",", ".")

                Peso = dtEnvase.Rows(j).Item("Peso")
                Peso = Peso.Replace(".", "")
                Peso = Peso.Replace(",", ".")

                sql = "INSERT INTO VENTASENVASE(CODPRODUCTO, CODVENTA, LINEANUMERO, " & _
                        "CODENVASE, CANTIDAD, PESO, CONTROLARPESO, CONTROLARSTOCK, LOTE) VALUES(" & _
                        "@P_CODPRODUCTO, " & codigo & ", @P_LINEANUMERO, " & _
                        "@P_CODENVASE, @P_CANTIDAD, @P_PESO, " & _
                        "@P_CONTROLARPESO, @P_CONTROLARSTOCK, " & _
                        "@P_LOTE )" & vbCrLf

                ' CInt requires ControlarStock to hold a numeric value. When it is 1, the
                ' container quantity is added to the client's ENVASECLIENTE balance, or a new
                ' balance is created with that quantity when the client has none.
                If CInt(dtEnvase.Rows(j).Item("ControlarStock")) = 1 Then

                    sql = sql & "IF EXISTS(SELECT CODENVASE FROM ENVASECLIENTE WHERE CODENVASE = @P_CODENVASE " & vbCrLf & _
                        "AND CODCLIENTE = " & codCliente & ") " & vbCrLf & _
                        "BEGIN " & vbCrLf & _
                        "   UPDATE ENVASECLIENTE SET CANTIDAD = CANTIDAD + @P_CANTIDAD " & vbCrLf & _
                        "   WHERE CODENVASE = @P_CODENVASE " & vbCrLf & _
                        "   AND CODCLIENTE = " & codCliente & " " & vbCrLf & _
                        "END " & vbCrLf & _
                        "ELSE " & vbCrLf & _
                        "BEGIN " & vbCrLf & _
                        "   INSERT INTO ENVASECLIENTE(CODENVASE, CODCLIENTE, CANTIDAD, FECGRA) " & vbCrLf & _
                        "   VALUES(@P_CODENVASE, " & codCliente & ", @P_CANTIDAD, GETDATE()) " & vbCrLf & _
                        "END " & vbCrLf

                End If

                cmd.Parameters.Clear()
                ' LOTE goes in as text, while the other container values are numeric parameters.
                cmd.Parameters.AddWithValue("@P_LOTE", dtEnvase.Rows(j).Item("LOTE").ToString())
                cmd.Parameters.AddWithValue("@P_CODPRODUCTO", ValorNumerico(dtEnvase.Rows(j).Item("CodProducto")))
                cmd.Parameters.AddWithValue("@P_LINEANUMERO", ValorNumerico(dtEnvase.Rows(j).Item("Lin")))
                cmd.Parameters.AddWithValue("@P_CODENVASE", ValorNumerico(dtEnvase.Rows(j).Item("CodEnvase")))
                cmd.Parameters.AddWithValue("@P_CANTIDAD", ValorNumerico(cantVent))
                cmd.Parameters.AddWithValue("@P_PESO", ValorNumerico(Peso))
                cmd.Parameters.AddWithValue("@P_CONTROLARPESO", ValorNumerico(dtEnvase.Rows(j).Item("ControlarPeso")))
                cmd.Parameters.AddWithValue("@P_CONTROLARSTOCK", ValorNumerico(dtEnvase.Rows(j).Item("ControlarStock")))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next


            'CambiarEstado si la venta es con ticket
            If codticket > "0" Then
                ' A positive ticket code sets that VENTASBALANZA ticket to ESTADO 1 and stores the
                ' code on the new sale. Both updates share the transaction, so a later failure
                ' undoes them too.
                sql = "UPDATE VENTASBALANZA SET ESTADO = 1 WHERE CODTICKET = " & codticket & ""

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = "UPDATE VENTAS SET CODTICKET = " & codticket & " WHERE CODVENTA = " & codigo & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If
            'modalidad = 0 significa contado
            If modalidad = "0" Then
                ' Till income is written only for cash sales with a till number above 0. With the
                ' default numcaja of "0", nothing is written here and the payment tables are never
                ' read.
                If numcaja > 0 Then
                    ' Change is rewritten from locale form in the same way as the amounts.
                    vuelto = vuelto.Replace(".", "")
                    vuelto = vuelto.Replace(",", ".")

                    'CADENA PARA INSERT DE INGRESOS
                    importe = dtFormaCobro.Rows(0).Item("IMPORTE")
                    ' The income's amount and till number both come from the first payment row
                    ' only, so dtFormaCobro needs at least one row; other rows add only their own
                    ' CAJAFORMACOBRO entries.
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    ' CODINGRESO is MAX+1 over CAJAINGRESOS. The batch inserts the income, links
                    ' it to the sale in CAJAFACTURASCOBRADAS and returns the code for the payment
                    ' rows that follow.
                    sql = "DECLARE @CODIGO NUMERIC(18) " & _
                        "SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS )" & vbCrLf & _
                        "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, VUELTO, FECINGRESO, FECGRA, OBSERVACION) " & _
                        "VALUES(@CODIGO, 0, " & "" & codUsuario & ", " & "" & codEmpresa & ", @P_NUMCAJA, " & codMoneda & ", @P_COTIZACION1, @P_COTIZACION2, @P_IMPORTE, @P_VUELTO, " & "'" & fechaVenta & "', GETDATE(), '') " & vbCrLf & _
                        "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) " & _
                        "VALUES(@CODIGO, " & codigo & ") " & _
                     "SELECT @CODIGO AS CODIGO "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@P_NUMCAJA", ValorNumerico(dtFormaCobro.Rows(0).Item("NUMCAJA")))
                    cmd.Parameters.AddWithValue("@P_COTIZACION1", ValorNumerico(cotizacion1))
                    cmd.Parameters.AddWithValue("@P_COTIZACION2", ValorNumerico(cotizacion2))
                    cmd.Parameters.AddWithValue("@P_IMPORTE", ValorNumerico(importe))
                    cmd.Parameters.AddWithValue("@P_VUELTO", ValorNumerico(vuelto))
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader

                    If dr.HasRows Then
                        dr.Read()
                        ' codigoingreso ties every payment form, cheque, card and credit-note row
                        ' below to this income.
                        codigoingreso = dr.Item("CODIGO")
                        dr.Close()
                    End If

                    sql = ""
                    ' One CAJAFORMACOBRO row per payment form, each with its own currency, rates
                    ' and amount converted from locale form.
                    For i = 0 To dtFormaCobro.Rows.Count - 1

                        Cot = dtFormaCobro.Rows(i).Item("cotizacion1")
                        CotD = dtFormaCobro.Rows(i).Item("cotizacion2")

                        'IMPORTE DE CADA FORMA DE COBRO
                        Importe1 = dtFormaCobro.Rows(i).Item("IMPORTE")

                        Cot = Cot.Replace(".", "")
                        Cot = Cot.Replace(",", ".")

                        CotD = CotD.Replace(".", "")
                        CotD = CotD.Replace(",", ".")

                        Importe1 = Importe1.Replace(".", "")
                        Importe1 = Importe1.Replace(",", ".")

                        'INSERTAR FORMAS DE COBRO(CajaFormaCobro)
                        ' Each payment row's LINEA becomes CODFORMACOBRO. Cheque, card and
                        ' credit-note rows point back to their payment form through the same line
                        ' value.
                        sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, " & _
                                      "COTIZACION1, COTIZACION2, IMPORTE) " & _
                                                "VALUES(@P_LINEA, " & codigoingreso & ", @P_CODFORCOBRO, @P_CODMONEDA, @P_COTIZACION1, @P_COTIZACION2, @P_IMPORTE) "

                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@P_LINEA", ValorNumerico(dtFormaCobro.Rows(i).Item("LINEA")))
                        cmd.Parameters.AddWithValue("@P_CODFORCOBRO", ValorNumerico(dtFormaCobro.Rows(i).Item("CODFORCOBRO")))
                        cmd.Parameters.AddWithValue("@P_CODMONEDA", ValorNumerico(dtFormaCobro.Rows(i).Item("CODMONEDA")))
                        cmd.Parameters.AddWithValue("@P_COTIZACION1", ValorNumerico(Cot))
                        cmd.Parameters.AddWithValue("@P_COTIZACION2", ValorNumerico(CotD))
                        cmd.Parameters.AddWithValue("@P_IMPORTE", ValorNumerico(Importe1))
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    Next

                    sql = ""
                    'CONCUERDE LA CANTIDAD DE FILAS
                    For i = 0 To dtCheque.Rows.Count - 1
                        'CODIGO PARA identificar a que caja(linea) pertenece el ingreso
                        cod = dtCheque.Rows(i).Item("linea")
                        'ENCONTRAR LA FILA QUE COINCIDA CON LA TABLA CAJAFORMACOBRO
                        fila = dtFormaCobro.Rows.Find(cod)
                        ' Rows.Find needs dtFormaCobro to have a primary key on the line value,
                        ' and throws MissingPrimaryKeyException without one. A line with no
                        ' matching payment row leaves fila as Nothing, so this read throws and the
                        ' sale rolls back. The cheque's currency, rates and amount come from that
                        ' payment row, not from dtCheque.
                        Cot = fila.Item("cotizacion1")
                        CotD = fila.Item("cotizacion2")
                        'IMPORTE DE CADA FORMA DE COBRO
                        Importe1 = fila.Item("IMPORTE")

                        Cot = Cot.Replace(".", "")
                        Cot = Cot.Replace(",", ".")

                        CotD = CotD.Replace(".", "")
                        CotD = CotD.Replace(",", ".")

                        Importe1 = Importe1.Replace(".", "")
                        Importe1 = Importe1.Replace(",", ".")

                        ' CODFORMACOBRO is the line number itself, matching the CAJAFORMACOBRO row
                        ' written above for the same income; CODSUCURSAL is the selling branch.
                        sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, " & _
                        "NUMCHEQUE, CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, " & _
                        "IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR) VALUES(" & "" & cod & ", " & "" & codigoingreso & ", " & _
                        "@P_CODBANCO, @P_NUMCHEQUE, " & _
                        "@P_CODMONEDA, " & codSucursal & ", @P_CODESTADO, " & _
                        "" & codUsuario & ", " & "" & codEmpresa & ", @P_VENCIMIENTO, @P_IMPORTE, @P_COTIZACION1, " & _
                        "@P_COTIZACION2, GETDATE(), @P_LIBRADOR) "

                        cmd.Parameters.Clear()
                        ' Cheque number, drawer and due date go in as text; the bank and state
                        ' codes are numeric.
                        cmd.Parameters.AddWithValue("@P_NUMCHEQUE", dtCheque.Rows(i).Item("NUMERO").ToString())
                        cmd.Parameters.AddWithValue("@P_LIBRADOR", dtCheque.Rows(i).Item("LIBRADOR").ToString())
                        cmd.Parameters.AddWithValue("@P_CODBANCO", ValorNumerico(dtCheque.Rows(i).Item("CODBANCO")))
                        cmd.Parameters.AddWithValue("@P_CODMONEDA", ValorNumerico(fila.Item("CODMONEDA")))
                        cmd.Parameters.AddWithValue("@P_CODESTADO", ValorNumerico(dtCheque.Rows(i).Item("CODESTADO")))
                        cmd.Parameters.AddWithValue("@P_VENCIMIENTO", dtCheque.Rows(i).Item("VENCIMIENTO").ToString())
                        cmd.Parameters.AddWithValue("@P_IMPORTE", ValorNumerico(Importe1))
                        cmd.Parameters.AddWithValue("@P_COTIZACION1", ValorNumerico(Cot))
                        cmd.Parameters.AddWithValue("@P_COTIZACION2", ValorNumerico(CotD))
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    Next

                    sql = ""
                    'CONCUERDE LA CANTIDAD DE FILAS
                    For i = 0 To dtTarjeta.Rows.Count - 1
                        'CODIGO PARA identificar a que caja(linea) pertenece el ingreso
                        cod = dtTarjeta.Rows(i).Item("linea")
                        'ENCONTRAR LA FILA QUE COINCIDA CON LA TABLA CAJAFORMACOBRO
                        fila = dtFormaCobro.Rows.Find(cod)
                        ' Card rows take their currency, rates and amount from the matching
                        ' payment row, exactly as cheques do.
                        Cot = fila.Item("cotizacion1")
                        CotD = fila.Item("cotizacion2")
                        'IMPORTE DE CADA FORMA DE COBRO
                        Importe1 = fila.Item("IMPORTE")

                        Cot = Cot.Replace(".", "")
                        Cot = Cot.Replace(",", ".")

                        CotD = CotD.Replace(".", "")
                        CotD = CotD.Replace(",", ".")

                        Importe1 = Importe1.Replace(".", "")
                        Importe1 = Importe1.Replace(",", ".")

                        ' Card rows always start with ESTADO 0.
                        sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, IMPORTE, " & _
                            "ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & "" & cod & ", " & "" & codigoingreso & ", " & _
                            "@P_CODTARJETA, @P_NUMTARJETA, @P_IMPORTE, 0, " & _
                            "@P_CODMONEDA, @P_COTIZACION1, @P_COTIZACION2) "

                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@P_CODTARJETA", ValorNumerico(dtTarjeta.Rows(i).Item("CODTARJETA")))
                        ' The card number passes through ValorNumerico, so it must be numeric text
                        ' or NULL.
                        cmd.Parameters.AddWithValue("@P_NUMTARJETA", ValorNumerico(dtTarjeta.Rows(i).Item("NUMERO")))
                        cmd.Parameters.AddWithValue("@P_IMPORTE", ValorNumerico(Importe1))
                        cmd.Parameters.AddWithValue("@P_CODMONEDA", ValorNumerico(fila.Item("CODMONEDA")))
                        cmd.Parameters.AddWithValue("@P_COTIZACION1", ValorNumerico(Cot))
                        cmd.Parameters.AddWithValue("@P_COTIZACION2", ValorNumerico(CotD))
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()

                    Next

                    ' The credit-note voucher type is read once from Validar_Tabla with NCREDITO
                    ' 1. If that returns 0, the first credit-note row's CODFORCOBRO is used and
                    ' kept for all later rows. For example, a result of 0 and a first row with
                    ' CODFORCOBRO 5 stamps 5 on every credit note.
                    Dim codComp As Int64 = funcion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)
                    sql = ""
                    For i = 0 To dtNotaCredito.Rows.Count - 1
                        'CODIGO PARA identificar a que caja(linea) pertenece el ingreso
                        cod = dtNotaCredito.Rows(i).Item("linea")
                        'ENCONTRAR LA FILA QUE COINCIDA CON LA TABLA CAJAFORMACOBRO
                        fila = dtFormaCobro.Rows.Find(cod)
                        If codComp = 0 Then
                            codComp = fila.Item("CODFORCOBRO")
                        End If

                        Cot = fila.Item("cotizacion1")
                        CotD = fila.Item("cotizacion2")
                        'IMPORTE DE CADA FORMA DE COBRO
                        Importe1 = fila.Item("IMPORTE")

                        Cot = Cot.Replace(".", "")
                        Cot = Cot.Replace(",", ".")

                        CotD = CotD.Replace(".", "")
                        CotD = CotD.Replace(",", ".")

                        Importe1 = Importe1.Replace(".", "")
                        Importe1 = Importe1.Replace(",", ".")

                        ' Credit-note rows start with ESTADO 0 and carry the voucher type chosen
                        ' above.
                        sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, " & _
                            "ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & "" & cod & ", " & "" & codigoingreso & ", " & codComp & ", " & _
                            "@P_NUMNOTACREDITO, @P_IMPORTE, 0, " & _
                            "@P_CODMONEDA, @P_COTIZACION1, @P_COTIZACION2) "

                        cmd.Parameters.Clear()
                        ' The credit-note number is parsed by ValorNumerico, so it must be numeric
                        ' text or NULL.
                        cmd.Parameters.AddWithValue("@P_NUMNOTACREDITO", ValorNumerico(dtNotaCredito.Rows(i).Item("NUMERO")))
                        cmd.Parameters.AddWithValue("@P_IMPORTE", ValorNumerico(Importe1))
                        cmd.Parameters.AddWithValue("@P_CODMONEDA", ValorNumerico(fila.Item("CODMONEDA")))
                        cmd.Parameters.AddWithValue("@P_COTIZACION1", ValorNumerico(Cot))
                        cmd.Parameters.AddWithValue("@P_COTIZACION2", ValorNumerico(CotD))
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    Next
                End If
            End If

            ' Validar_Tabla on ELECTRONICO decides whether SP_FACTURA_GUARDA_XML runs for the new
            ' sale. The procedure runs inside the transaction, so an error from it undoes the
            ' whole sale.
            Dim electronico As Int16 = funcion.Validar_Tabla("ELECTRONICO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa)
            If electronico = 1 Then
                sql = " EXEC dbo.SP_FACTURA_GUARDA_XML " & codigo & " "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            ' Commit is reached only after every insert and the optional procedure have succeeded.
            myTrans.Commit()
        Catch ex As Exception
            ' The full exception text is shown in a message box; the caller only receives the 0
            ' return.
            MsgBox(ex.ToString)
            Try
                ' Rolls back using the name given to BeginTransaction. A SqlException from the
                ' rollback itself is swallowed, and 0 is still returned on both paths.
                myTrans.Rollback("insertarventas")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return (0)
                End If
            End Try
            Return (0)
        Finally
            ' Runs after a commit and also after the Catch returns 0, so ser.Cerrar gets the
            ' connection on every path through the Try.
            ser.Cerrar(sqlc)
        End Try

        ' Reached only after a commit; returns the CODVENTA read from the header batch.
        Return (codigo)


    End Function

    ''' <summary>
    ''' Turns a value into a parameter value. Nothing, DBNull and the text NULL in any letter case
    ''' give DBNull. Other strings are trimmed and parsed as an invariant Decimal, so " 1234.50 "
    ''' gives 1234.50 and 1e3 gives 1000. A non-string, such as a number from a typed column, is
    ''' returned unchanged. An empty or non-numeric string, or one with a comma, makes Decimal.Parse
    ''' throw FormatException.
    ''' </summary>
    Private Shared Function ValorNumerico(ByVal valor As Object) As Object
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return DBNull.Value
        Dim texto As String = valor.ToString().Trim()
        ' This check comes before the string test, so the NULL marker set for a blank vehicle or
        ' driver never reaches Decimal.Parse.
        If texto.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
        If TypeOf valor Is String Then
            ' NumberStyles.Float accepts a sign, a decimal point, an exponent and surrounding
            ' spaces, but no thousands separators.
            Return Decimal.Parse(texto, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return valor
    End Function

End Class
