Imports System.Data.SqlClient

Partial Public Class Informes

    ''' <summary>
    ''' Lists voided vouchers for a company: credit notes (TIPO 1) and receipts (any other TIPO),
    ''' with amounts in the requested currency. Unlike the other reports, it fills a new local
    ''' DataSet read from the Direccion argument and uses the EmpCodigo and EmpDescripcion
    ''' arguments. The inner Try handles the reader, so a read failure still lets the header row be
    ''' added. The outer Try always closes the connection opened before it.
    ''' </summary>
    Public Function infListadoComprobanteAnulado(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal codmoneda_informe As Long, ByVal moneda_informe As String, ByVal moneda_descripcion As String,
                                                 ByVal cotizacion As Decimal, ByVal fecha_desde As String, ByVal fecha_hasta As String, ByVal desdeCobrador As String, ByVal hastaCobrador As String,
                                                 ByVal canDecimales As Integer, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        ser = New BD.ABD
        ser.Abrir(sqlc)
        Try
            ' condiciones follows the company filter and comes before ORDER BY. It must start with
            ' AND and may use the CA, TC, CL, M and C aliases. Sorting on TIPO first lists all
            ' credit notes before receipts, each group by date.
            sql = " SELECT CA.TIPO AS TIPO, CONVERT(VARCHAR(10), CA.FECHACOMPROBANTE, 103) AS FECHA, " &
                  " CA.FECHACOMPROBANTE AS FECHAORDEN, " &
                  " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " &
                  " CA.NUMCOMPROBANTE AS NUMNOTACREDITO, " &
                  " RTRIM(C.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(C.DESCOBRADOR) AS DESCOBRADOR, " &
                  " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, " &
                  " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, CA.IMPORTE, CA.COTIZACION1 " &
                  " FROM COMPROBANTEANULADO CA INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = CA.CODCOMPROBANTE " &
                  " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = CA.CODCLIENTE " &
                  " INNER JOIN MONEDA M ON M.CODMONEDA = CA.CODMONEDA " &
                  " INNER JOIN COBRADOR C ON C.CODCOBRADOR = CA.CODCOBRADOR " &
                  " WHERE CA.CODEMPRESA = " & EmpCodigo & " " & condiciones & " ORDER BY TIPO, FECHAORDEN, NUMTIPOCOMPRO, DESCOMPROBANTE "
            cmd = New SqlCommand(sql, sqlc)
            dr = cmd.ExecuteReader
            Try
                While dr.Read

                    row = ds.Tables("Detalle").NewRow
                    ' 1= Nota de Credito, 2 = Recibo
                    If dr("TIPO") = 1 Then
                        row("Campo1") = "NOTA DE CREDITO"
                    Else
                        row("Campo1") = "RECIBO"
                    End If
                    row("Campo2") = dr("FECHA")
                    row("Campo3") = dr("NUMTIPOCOMPRO")
                    row("Campo4") = dr("NUMNOTACREDITO")
                    row("Campo5") = dr("NUMCOBRADOR")
                    row("Campo6") = dr("DESCOBRADOR")
                    row("Campo7") = dr("NUMCLIENTE")
                    row("Campo8") = dr("CLIENTE")
                    ' Foreign amounts are converted as IMPORTE times COTIZACION1, divided by
                    ' cotizacion, rounded to canDecimales. For example, 100 at COTIZACION1 7000
                    ' with cotizacion 7000 gives 100; with cotizacion 1 it gives 700000. A
                    ' cotizacion of zero makes the Decimal division throw; the inner Catch reports
                    ' it and the remaining rows are not read.
                    If codmoneda_informe = dr("CODMONEDA") Then
                        row("Numero1") = dr("IMPORTE")
                    Else
                        row("Numero1") = Math.Round(((CDec(dr("IMPORTE")) * CDec(dr("COTIZACION1"))) / cotizacion), canDecimales)
                    End If
                    ds.Tables("Detalle").Rows.Add(row)
                End While
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                ' Closing the reader here, rather than in the outer Finally, lets the header row
                ' be built on the same connection even after a read error.
                dr.Close()
            End Try
            'CABECERA
            row = ds.Tables("Cabecera").NewRow
            ' The header holds the company, currency description, date range and collector range
            ' in Campo7 and Campo8; Campo5 and Campo6 are left unset.
            row("Campo1") = EmpDescripcion
            row("Campo2") = moneda_descripcion
            row("Campo3") = fecha_desde
            row("Campo4") = fecha_hasta
            row("Campo7") = desdeCobrador
            row("Campo8") = hastaCobrador

            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Assigning to the function name returns the local DataSet built in this call.
        infListadoComprobanteAnulado = ds
    End Function

    ''' <summary>
    ''' Prints one value inventory from VALORES with its concept lines and detail lines, one Detalle
    ''' row per detail line. Each row also carries a running total in the currency returned by
    ''' funcion.Predeterminado (Numero3) and the rate used for that row (Numero4). Detail rows join
    ''' to their concept on inventory, payment method and currency, so a concept with no detail
    ''' lines produces no row.
    ''' </summary>
    Public Function impValores(ByVal codInventario As Long) As DataSet
        ds.Clear()
        ' Ordering by concept line, then detail line, makes the running total below build up in
        ' printed order.
        sql = "SELECT CA.NUMCAJA, RTRIM(CA.NUMEROCAJA) AS CAJA, CO.CODCOBRADOR, RTRIM(CO.NUMCOBRADOR) AS NUMCOBRADOR, " &
           "RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, TC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, " &
           "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(VA.NUMERO) AS NUMEROINVENTARIO, " &
           "CONVERT(VARCHAR(10), VA.FECHAINVENTARIO, 103) AS FECHAINVENTARIO, " &
           "TF.CODFORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, " &
           "M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " &
           "VC.LINEA AS LINEACONCEPTO, VD.LINEA AS LINEA, VD.DESCRIPCION, VD.NUMERO, " &
           "ISNULL(CONVERT(VARCHAR(10), VD.FECHA, 103), '') AS FECHA, VD.CANTIDAD, VD.IMPORTE " &
            "FROM VALORES VA INNER JOIN CAJA CA ON CA.NUMCAJA = VA.NUMCAJA " &
            "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " &
            "INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = VA.CODCOMPROBANTE " &
            "INNER JOIN VALORESCONCEPTO VC ON VC.CODINVENTARIO = VA.CODINVENTARIO " &
            "INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = VC.CODFORCOBRO " &
            "INNER JOIN MONEDA M ON M.CODMONEDA = VC.CODMONEDA " &
            "INNER JOIN VALORESDETALLE VD ON VD.CODINVENTARIO = VC.CODINVENTARIO AND VD.CODFORCOBRO = VC.CODFORCOBRO AND VD.CODMONEDA = VC.CODMONEDA " &
            "WHERE VA.CODINVENTARIO = " & codInventario & "ORDER BY LINEACONCEPTO, LINEA "
        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' The total is not reset between concepts, so Numero3 on the last row is the whole
            ' inventory total. For example, 50000 in the default currency followed by 10 at rate
            ' 7000 gives Numero3 values of 50000, then 120000.
            Dim totalGuaranil As Decimal
            totalGuaranil = 0
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("NUMCAJA")
                row("Campo2") = dr("CAJA")
                row("Campo3") = dr("NUMCOBRADOR")
                row("Campo4") = dr("DESCOBRADOR")
                row("Campo5") = dr("NUMCOMPROBANTE")
                row("Campo6") = dr("DESCOMPROBANTE")
                row("Campo7") = dr("NUMEROINVENTARIO")
                row("Campo8") = dr("FECHAINVENTARIO")
                row("Campo9") = dr("NUMFORCOBRO")
                row("Campo10") = dr("DESFORCOBRO")
                row("Campo11") = dr("NUMMONEDA")
                row("Campo12") = dr("DESMONEDA")
                row("Campo13") = dr("LINEACONCEPTO")
                row("Campo14") = dr("LINEA")
                row("Campo15") = dr("DESCRIPCION")
                row("Campo16") = dr("NUMERO")
                row("Campo17") = dr("FECHA")
                row("Numero1") = dr("CANTIDAD")
                row("Numero2") = dr("IMPORTE")
                Dim codMonedaGuarani As Long = 0
                Dim cotizacionGuaranie As Decimal
                cotizacionGuaranie = 0
                ' The default currency code is the CODMONEDA of the first row returned by
                ' funcion.Predeterminado for MONEDA. The lookup repeats on each row with the same
                ' arguments. An empty result makes Rows(0) throw, which ends the report through
                ' the Catch.
                codMonedaGuarani = CLng(funcion.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", empCodigo, "PRIORIDAD").Tables("Table").Rows(0)("CODMONEDA"))
                ' Other currencies use Cotizacion1Compra from funcion.Moneda_Cotizacion for the
                ' inventory date as a multiplier. Default-currency amounts are added unchanged,
                ' and their Numero4 stays 0.
                If dr("CODMONEDA") <> codMonedaGuarani Then
                    cotizacionGuaranie = CDec(funcion.Moneda_Cotizacion(empCodigo, dr("CODMONEDA"), dr("FECHAINVENTARIO")).Tables("Table").Rows(0)("Cotizacion1Compra"))
                    totalGuaranil = totalGuaranil + (CDec(dr("IMPORTE")) * cotizacionGuaranie)
                Else
                    totalGuaranil = totalGuaranil + dr("IMPORTE")
                End If
                row("Numero4") = cotizacionGuaranie
                row("Numero3") = totalGuaranil
                ds.Tables("Detalle").Rows.Add(row)
            End While
            'CABECERA
            row = ds.Tables("Cabecera").NewRow
            ' Only the company name goes in the header; caja, collector, voucher and inventory
            ' data travel on every detail row.
            row("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Checks invoice numbering for gaps. The query collects the sales matching condiciones, and
    ''' the reader loop keeps only the first and last NUMVENTA in sort order. The For loop then
    ''' walks the numbers from first to last, looking each up with funcion.Descripcion_Tabla, and
    ''' writes one Detalle row per number. A row shows the payment mode or ANULADO, or FECHA when
    ''' the sale falls outside the date filter, or FALTANTE when the number is not found.
    ''' UltimoTimbrado carries the last timbrado seen onto FALTANTE rows.
    ''' </summary>
    Public Function infControlSecuenciaFacturas(ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal condiciones As String, ByVal expedicion As String, ByVal EmpCodigo As Integer, ByVal desdeNumero As String, ByVal hastanumero As String) As DataSet


        ds.Clear()
        ' comprEmpresa keeps the first number found, comprVenta is the number being checked, and
        ' ultimoNumero is where the walk stops.
        Dim comprEmpresa As String = ""
        Dim comprVenta As String = ""
        Dim ultimoNumero As String = ""
        Dim librosestado As Integer = 1

        'BUSCAMOS LA CANTIDAD DE FACTURAS TIMBRADAS
        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL,  " &
              " CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHA, RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, V.NUMVENTA AS NUMERO, " &
              "     CASE WHEN V.ESTADO = 1 THEN 'ANULADO' " &
              "   WHEN V.MODALIDADPAGO  = 0 THEN 'CONTADO' " &
              "  WHEN V.MODALIDADPAGO  = 1 THEN 'CREDITO' " &
              "     ELSE 'COBRADO' " &
              "   END AS OBSERVACION  " &
              " FROM VENTAS V " &
              " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL " &
              " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE  " &
              " WHERE V.CODEMPRESA = " & EmpCodigo & condiciones & " ORDER BY V.NUMVENTA, S.NUMSUCURSAL, TC.NUMTIPOCOMPRO "

        Dim codigoComprobante As Integer
        Dim numeroComprobante, numeroVenta, numeroTimbrado As String

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' The query sorts by NUMVENTA first, so the first row sets the starting number and the
            ' last row leaves ultimoNumero at the end of the range. No other column of the result
            ' is read.
            While dr.Read
                ultimoNumero = CStr(dr("NUMERO"))
                If comprEmpresa = "" Then
                    comprEmpresa = CStr(dr("NUMERO"))
                End If

                If comprVenta = "" Then
                    comprVenta = comprEmpresa
                End If
            End While
            'si la descripcion de la venta es mayor a 0 y diferentes a vacio
            'buscar el final de la secuencia
            If ultimoNumero.Trim <> "" And comprEmpresa.Trim <> "" And comprVenta.Trim <> "" Then
                'VERIFICAMOS SI SE ENCUENTRA TODAS LAS FACTURAS QUE SE TIMBRARON
                For x As Integer = 0 To 9999999
                    x = x + 1
                    Dim condicionesSucursal As String = ""
                    ' The branch filter allows either end to be blank, which leaves that side of
                    ' the NUMSUCURSAL range open. Quotes are doubled before the values go into the
                    ' SQL text.
                    If desdeSucursal.Trim <> "" And hastaSucursal.Trim <> "" Then
                        condicionesSucursal = " AND S.NUMSUCURSAL >= '" & desdeSucursal.Trim.Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & hastaSucursal.Trim.Replace("'", "''") & "' "
                    ElseIf desdeSucursal.Trim <> "" And hastaSucursal.Trim = "" Then
                        condicionesSucursal = " AND S.NUMSUCURSAL >= '" & desdeSucursal.Trim.Replace("'", "''") & "' "
                    ElseIf desdeSucursal.Trim = "" And hastaSucursal.Trim <> "" Then
                        condicionesSucursal = " AND S.NUMSUCURSAL <= '" & hastaSucursal.Trim.Replace("'", "''") & "' "
                    End If

                    'BUSCAMOS EL CODIGO DEL COMPROBANTE
                    codigoComprobante = funcion.Descripcion_Tabla("V.CODCOMPROBANTE", " VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                                  "V.NUMVENTA = '" & comprVenta.Trim & "' " & condicionesSucursal & " AND V.FECHAVENTA ", desdeFecha & "' ---- ", EmpCodigo)
                    'si encontro el codigo del comprobante
                    If codigoComprobante > 0 Then
                        'buscamos el timbrado si tiene actualmente
                        numeroVenta = funcion.Descripcion_Tabla("V.NUMVENTA", "VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                        "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V. FECHAVENTA ", desdeFecha & "' ---- ", EmpCodigo)
                        ' The voucher code found for this number, within the branch and date
                        ' filters, becomes the NUMTIPOCOMPRO shown as the "code - number" label in
                        ' Campo5.
                        numeroComprobante = funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigoComprobante, EmpCodigo)

                        'si el timbrado  es mayor a 0 obtenemos x registro
                        If numeroVenta > "0" Then
                            ' This comparison is on text, and a result of "0" is treated as no
                            ' match, as with DESSUCURSAL below.
                            row = ds.Tables("Detalle").NewRow
                            numeroTimbrado = funcion.Descripcion_Tabla("NROTIMBRADO", "VENTAS", "NUMVENTA = '" & comprVenta.Trim & "'  AND CODCOMPROBANTE ", codigoComprobante, EmpCodigo)
                            row("Campo10") = numeroTimbrado
                            UltimoTimbrado = numeroTimbrado
                            ' The mode starts as CONTADO and is set from MODALIDADPAGO: 0 gives
                            ' CONTADO, anything else CREDITO. ESTADO = 1 then overrides both with
                            ' ANULADO, the same precedence as the CASE in the first query.
                            row("Campo4") = "CONTADO"
                            'buscamos si es contado o credito
                            If CDbl(funcion.Descripcion_Tabla("MODALIDADPAGO", "VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                              "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ", desdeFecha & "' ---- ", EmpCodigo)) = 0 Then
                                row("Campo4") = "CONTADO"
                            Else
                                row("Campo4") = "CREDITO"
                            End If
                            'buscamos si es anulado
                            If CDbl(funcion.Descripcion_Tabla("V.ESTADO", " VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                              "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ",
                                                              desdeFecha & "' ---- ", EmpCodigo)) = 1 Then
                                row("Campo4") = "ANULADO"
                            End If
                            row("Campo5") = numeroComprobante & " - " & comprVenta.Trim
                            row("Campo6") = ""
                            ds.Tables("Detalle").Rows.Add(row)
                        End If

                    Else

                        'si sucedio algun error por la fecha o no encuentra comprobante
                        'buscamos si fue algun error de codigos o verificamos
                        codigoComprobante = funcion.Descripcion_Tabla("CODCOMPROBANTE", " VENTAS ", "NUMVENTA", comprVenta.Trim, EmpCodigo)
                        ' The number was not found within the filters, so it is looked up again by
                        ' NUMVENTA alone. This separates a sale that exists outside the branch or
                        ' date filter from one that is missing.
                        numeroVenta = funcion.Descripcion_Tabla("NUMVENTA", "VENTAS", "NUMVENTA = '" & comprVenta.Trim &
                                                              "'  AND CODCOMPROBANTE ", codigoComprobante, EmpCodigo)
                        numeroComprobante = funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigoComprobante, EmpCodigo)
                        If CDbl(numeroVenta) > 0 Then

                            Dim fechaFactura1 As String = funcion.Descripcion_Tabla("CONVERT(VARCHAR(10),FECHAVENTA, 103)", "VENTAS", "NUMVENTA = '" & comprVenta.Trim & "'  AND CODCOMPROBANTE ", codigoComprobante, EmpCodigo)
                            row = ds.Tables("Detalle").NewRow
                            row("Campo4") = fechaFactura1
                            numeroTimbrado = funcion.Descripcion_Tabla("NROTIMBRADO", "VENTAS", "NUMVENTA = '" & comprVenta.Trim & "'  AND CODCOMPROBANTE ", codigoComprobante, EmpCodigo)
                            row("Campo10") = numeroTimbrado
                            UltimoTimbrado = numeroTimbrado


                            ' Passing each date through CDate rewrites its text in the current
                            ' culture's format. desdeFecha and hastaFecha are rewritten too, and
                            ' the new text is used by later iterations and by the header's date
                            ' range.
                            fechaFactura1 = CDate(fechaFactura1)
                            'ponemos el formato de fecha x si hay problema
                            If desdeFecha <> "" Then desdeFecha = CDate(desdeFecha)
                            If hastaFecha <> "" Then hastaFecha = CDate(hastaFecha)

                            'buscamos la  fecha de la venta si esta dentro del filtro

                            If desdeFecha <> "" And hastaFecha <> "" Then
                                ' A sale inside the date range gets its payment mode or ANULADO.
                                ' One outside it keeps its date in Campo4 and is marked FECHA in
                                ' Campo6. For example, with a March range, a sale dated 15
                                ' February shows that date and FECHA. If both dates are blank, no
                                ' branch runs: Campo4 keeps the date and Campo6 stays unset.
                                If CDate(fechaFactura1) >= CDate(desdeFecha) And CDate(fechaFactura1) <= CDate(hastaFecha) Then
                                    row("Campo6") = ""
                                    'buscamos si es contado o credito
                                    If CDbl(funcion.Descripcion_Tabla("MODALIDADPAGO", "VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                                      "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ", fechaFactura1 & "' ---- ", EmpCodigo)) = 0 Then
                                        row("Campo4") = "CONTADO"
                                    Else
                                        row("Campo4") = "CREDITO"
                                    End If
                                    'buscamos si es anulado
                                    If CDbl(funcion.Descripcion_Tabla("V.ESTADO", " VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                                      "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ",
                                                                      fechaFactura1 & "' ---- ", EmpCodigo)) = 1 Then
                                        row("Campo4") = "ANULADO"
                                    End If
                                Else
                                    row("Campo6") = "FECHA"
                                End If
                            ElseIf desdeFecha <> "" And hastaFecha = "" Then
                                If CDate(fechaFactura1) >= CDate(desdeFecha) Then
                                    row("Campo6") = ""
                                    'buscamos si es contado o credito
                                    If CDbl(funcion.Descripcion_Tabla("MODALIDADPAGO", "VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                                      "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ", fechaFactura1 & "' ---- ", EmpCodigo)) = 0 Then
                                        row("Campo4") = "CONTADO"
                                    Else
                                        row("Campo4") = "CREDITO"
                                    End If
                                    'buscamos si es anulado
                                    If CDbl(funcion.Descripcion_Tabla("V.ESTADO", " VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                                      "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ",
                                                                      fechaFactura1 & "' ---- ", EmpCodigo)) = 1 Then
                                        row("Campo4") = "ANULADO"
                                    End If

                                Else
                                    row("Campo6") = "FECHA"
                                End If
                            ElseIf desdeFecha = "" And hastaFecha <> "" Then
                                If CDate(fechaFactura1) <= CDate(hastaFecha) Then
                                    row("Campo6") = ""
                                    'buscamos si es contado o credito
                                    If CDbl(funcion.Descripcion_Tabla("MODALIDADPAGO", "VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                                      "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ", fechaFactura1 & "' ---- ", EmpCodigo)) = 0 Then
                                        row("Campo4") = "CONTADO"
                                    Else
                                        row("Campo4") = "CREDITO"
                                    End If
                                    'buscamos si es anulado
                                    If CDbl(funcion.Descripcion_Tabla("V.ESTADO", " VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL ",
                                                                      "V.NUMVENTA = '" & comprVenta.Trim & "' AND V.CODCOMPROBANTE = " & codigoComprobante & condicionesSucursal & " AND V.FECHAVENTA ",
                                                                      fechaFactura1 & "' ---- ", EmpCodigo)) = 1 Then
                                        row("Campo4") = "ANULADO"
                                    End If

                                Else
                                    row("Campo6") = "FECHA"
                                End If
                            End If
                            row("Campo5") = numeroComprobante & " - " & comprVenta.Trim
                            ds.Tables("Detalle").Rows.Add(row)
                        Else

                            ' Not found even without filters: the number is reported as FALTANTE
                            ' under the last timbrado seen, which is blank if none has been seen
                            ' yet.
                            row = ds.Tables("Detalle").NewRow
                            row("Campo4") = "FALTANTE"
                            row("Campo5") = "  " & comprVenta.Trim
                            row("Campo6") = ""
                            row("Campo10") = UltimoTimbrado
                            ds.Tables("Detalle").Rows.Add(row)
                        End If

                    End If

                    'si encontro nuestro limite superior detenemos el ciclo para evitar problemas en bucle infinito

                    If CDec(comprVenta) = CDec(ultimoNumero) Then
                        ' The walk stops once the last number from the first query has been
                        ' processed.
                        Exit For
                    Else
                        ' Incrementing through CDec drops leading zeros, so an 11- or 12-digit
                        ' result is padded back to 13 characters. For example, 0010010000099 plus
                        ' one gives 10010000100 (11 digits), which becomes 0010010000100. Results
                        ' of other lengths are left as they are.
                        comprVenta = CDec(comprVenta) + 1
                        If comprVenta.Length < 13 Then
                            If comprVenta.Length = 11 Then
                                comprVenta = "00" & CStr(CDec(comprVenta)).Trim
                            ElseIf comprVenta.Length = 12 Then
                                comprVenta = "0" & CStr(CDec(comprVenta)).Trim
                            End If
                        End If

                    End If
                Next

            End If


            ' The branch name is looked up from desdeSucursal only and shown only when the lookup
            ' does not return "0". Campo5 holds the first invoice number found.
            row = ds.Tables("Cabecera").NewRow
            Dim DESSUCURSAL As String
            DESSUCURSAL = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "NUMSUCURSAL", desdeSucursal, EmpCodigo)
            row("Campo1") = empDescripcion
            If DESSUCURSAL <> "0" Then
                row("Campo2") = DESSUCURSAL
            End If
            row("Campo4") = "Del  " & desdeFecha & " al " & hastaFecha
            row("Campo5") = comprEmpresa
            row("Campo6") = expedicion
            row("Campo7") = desdeNumero
            row("Campo8") = hastanumero
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' Errors are shown and not rethrown, so the report returns with whatever rows were
            ' added before the failure.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds


    End Function


End Class
