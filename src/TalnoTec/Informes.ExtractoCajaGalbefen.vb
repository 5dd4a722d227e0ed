Imports BD.ABD
Imports System.Data.SqlClient
Imports FUNCIONES.Validaciones

Partial Public Class Informes
    'Parametros

#Region "INFORMES AGREGADOS"

    ''' <summary>
    ''' Builds a cash-box statement report into ds. One SQL batch returns, per box, opening-balance
    ''' rows tagged 123 (ingress) and 321 (egress), plus one row per in-range movement tagged 1
    ''' (ingress) or 2 (egress). The read loop turns these into Detalle rows, then adds one Cabecera
    ''' row. The SQL fragments condicionesIngreso, condicionesEgreso, fechaAnteriorIng,
    ''' fechaAnteriorEgr and condicionesCaja are spliced in verbatim after an equality test, so each
    ''' must be empty or start with AND. cotizacion must parse as a decimal.
    ''' </summary>
    Public Function infExtractoCajaGalbefen(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, ByVal fechaAnteriorIng As String, ByVal fechaAnteriorEgr As String, ByVal condicionesCaja As String) As DataSet
        ' Clears the shared DataSet before it is refilled by ReadXml below, so rows from an
        ' earlier call do not carry over into this report.
        ds.Clear()
        sql = ""
        ' First opening-balance block: summed ingress before the period for ingresos that have no
        ' CAJAFORMACOBRO detail. Each amount is net of change (vuelto). If its currency equals
        ' codMoneda it is kept as is; otherwise it is converted through its own rate and the
        ' report rate. For example, 100 at COTIZACION1 7.5 with @cotizacion 1 gives 750.
        sql = sql & "   SELECT 123 AS MOVIMIENTO, /*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbNewLine
        sql = sql & " ISNULL(SUM(CASE CI.CODMONEDA WHEN " & codMoneda & " " & vbNewLine
        sql = sql & " THEN CI.IMPORTE - isnull(ci.vuelto, 0) " & vbNewLine
        sql = sql & " ELSE " & vbNewLine
        sql = sql & "      (CI.IMPORTE - isnull(ci.vuelto, 0)) * CI.COTIZACION1 / @cotizacion " & vbNewLine
        sql = sql & "      End), 0) " & vbNewLine
        sql = sql & " AS SALDOINGRESO, " & vbNewLine
        ' Balance rows are labelled with the requested start date. FECHAORDEN below takes the
        ' latest earlier movement date so that, under the final ORDER BY, they sort ahead of the
        ' box's in-range movements.
        sql = sql & " @desdeFecha AS FECHA, " & vbNewLine
        sql = sql & "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & vbNewLine
        sql = sql & "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, " & vbNewLine
        sql = sql & "NULL AS NUMERO, NULL AS OBSERVACION, " & vbNewLine
        sql = sql & "NULL AS NUMCONCEPTO, NULL AS CONCEPTO, " & vbNewLine
        sql = sql & "NULL AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA, " & vbNewLine
        sql = sql & "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME, " & vbNewLine
        sql = sql & "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO " & vbNewLine
        sql = sql & "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
        sql = sql & "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbNewLine
        sql = sql & "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbNewLine
        sql = sql & "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO " & vbNewLine
        ' Keeps only ingresos with an IMPORTE and no detail rows. The second block takes the
        ' complementary set, so no ingreso is summed in both.
        sql = sql & "WHERE CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO /*AND IMPORTE < 0*/) = 0 AND " & vbNewLine
        sql = sql & "CI.CODEMPRESA = " & empCodigo & " " & vbNewLine
        ' The caller's date fragment is what limits these sums to movements before the period;
        ' without it the block would total the whole history.
        sql = sql & fechaAnteriorIng & " " & vbNewLine
        sql = sql & "  " & vbNewLine
        sql = sql & condicionesCaja & " " & vbNewLine
        ' Grouping by NUMCAJA yields at most one row per box from this block. The CAJA label is
        ' taken through MAX because it is not in the GROUP BY.
        sql = sql & "GROUP BY CI.NUMCAJA " & vbNewLine
        sql = sql & "----------------------------------------------------------------------------------------------------------------" & vbNewLine
        sql = sql & "---------------------------------------------------------------------------------------------------------------- " & vbNewLine
        sql = sql & "-- ESTE UNION ES PARA LAS INGRESOS QUE TIENEN DETALLE, CAJAFORMACOBRO---------------------------------------- " & vbNewLine
        'tenemos que restar el campo vuelto de los registros con fec anterior a la fecha de inicio
        sql = sql & "  " & vbNewLine
        sql = sql & "UNION ALL  " & vbNewLine
        sql = sql & "        " & vbNewLine
        ' Second opening-balance block, also tagged 123: ingresos whose amounts come from their
        ' CAJAFORMACOBRO detail rows, converted the same way as the first block.
        sql = sql & "SELECT 123 AS MOVIMIENTO, /*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/  " & vbNewLine
        sql = sql & "ISNULL(SUM(CASE CI.CODMONEDA WHEN " & codMoneda & "   " & vbNewLine
        sql = sql & " THEN   " & vbNewLine
        sql = sql & "CFC.IMPORTE " & vbNewLine
        sql = sql & "ELSE  " & vbNewLine
        sql = sql & "CFC.IMPORTE * CI.COTIZACION1 / @cotizacion " & vbNewLine
        sql = sql & "       End), 0) - " & vbNewLine
        ' Change is subtracted once per box through a subquery rather than inside the SUM. The
        ' join repeats each ingreso once per detail row, so subtracting vuelto there would count
        ' it once per detail line. The subquery filters on FECINGRESO < @desdeFecha directly, not
        ' on fechaAnteriorIng.
        sql = sql & "(SELECT ISNULL(SUM(CASE CI2.CODMONEDA WHEN " & codMoneda & " THEN VUELTO ELSE VUELTO * CI2.COTIZACION1 / @cotizacion END),0) FROM CAJAINGRESOS CI2 WHERE NUMCAJA = CI.NUMCAJA AND FECINGRESO < @desdeFecha AND (SELECT COUNT(*) FROM CAJAFORMACOBRO cfc3 WHERE cfc3.CODINGRESO = CI2.CODINGRESO) > 0)  " & vbNewLine
        sql = sql & "AS SALDOINGRESO,  " & vbNewLine
        sql = sql & "    @desdeFecha AS FECHA,  " & vbNewLine
        sql = sql & "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN,  " & vbNewLine
        sql = sql & "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA,  " & vbNewLine
        sql = sql & "NULL AS NUMERO, NULL AS OBSERVACION,  " & vbNewLine
        sql = sql & "NULL AS NUMCONCEPTO, NULL AS CONCEPTO,  " & vbNewLine
        sql = sql & "NULL AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA,  " & vbNewLine
        sql = sql & "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME,  " & vbNewLine
        sql = sql & "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO  " & vbNewLine
        sql = sql & "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbNewLine
        sql = sql & "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA  " & vbNewLine
        sql = sql & "INNER JOIN CAJAFORMACOBRO CFC ON CI.CODINGRESO = CFC.CODINGRESO " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO  " & vbNewLine
        sql = sql & "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA  " & vbNewLine
        sql = sql & "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR  " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO  " & vbNewLine
        ' Also admits ingresos with a NULL IMPORTE, since their value comes only from the joined
        ' detail rows.
        sql = sql & "WHERE (CI.IMPORTE IS NULL OR (CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO/* AND IMPORTE < 0*/) > 0)) AND  " & vbNewLine
        sql = sql & "CI.CODEMPRESA = " & empCodigo & " " & vbNewLine
        sql = sql & fechaAnteriorIng & " " & vbNewLine
        sql = sql & "  " & vbNewLine
        sql = sql & condicionesCaja & " " & vbNewLine
        sql = sql & "GROUP BY CI.NUMCAJA  " & vbNewLine
        sql = sql & "----------------------------------------------------------------------------------------------------------------" & vbNewLine
        sql = sql & "---------------------------------------------------------------------------------------------------------------- " & vbNewLine
        'EGRESOS
        sql = sql & "UNION ALL " & vbNewLine
        ' Opening-balance block for egresos before the period, one row per box. No change
        ' adjustment applies to these amounts.
        sql = sql & "SELECT 321 AS MOVIMIENTO, /*ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbNewLine
        sql = sql & " ISNULL(SUM(CASE CE.CODMONEDA WHEN " & codMoneda & " " & vbNewLine
        sql = sql & " THEN CE.IMPORTE " & vbNewLine
        sql = sql & " ELSE " & vbNewLine
        sql = sql & "      CE.IMPORTE * CE.COTIZACION1 / @cotizacion " & vbNewLine
        sql = sql & "      End), 0) " & vbNewLine
        sql = sql & " AS SALDOINGRESO, " & vbNewLine
        sql = sql & " @desdeFecha AS FECHA, " & vbNewLine
        sql = sql & "MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, " & vbNewLine
        sql = sql & "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, " & vbNewLine
        sql = sql & "NULL AS NUMERO, NULL AS OBSERVACION, " & vbNewLine
        sql = sql & "NULL AS NUMCONCEPTO, NULL AS CONCEPTO, " & vbNewLine
        sql = sql & "NULL AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA, " & vbNewLine
        sql = sql & "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME, " & vbNewLine
        sql = sql & "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO " & vbNewLine
        sql = sql & "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
        sql = sql & "INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbNewLine
        sql = sql & "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbNewLine
        sql = sql & "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbNewLine
        sql = sql & "WHERE /*CI.TIPOINGRESO = 1 */" & vbNewLine
        sql = sql & "CE.CODEMPRESA = " & empCodigo & " " & vbNewLine
        ' Uses the egress-specific date fragment, because CAJAEGRESOS is filtered on
        ' FECHAMOVIMIENTO rather than FECINGRESO.
        sql = sql & fechaAnteriorEgr & " " & vbNewLine
        sql = sql & condicionesCaja & " " & vbNewLine
        sql = sql & "GROUP BY CE.NUMCAJA " & vbNewLine
        sql = sql & "  " & vbNewLine
        sql = sql & "UNION ALL " & vbNewLine
        ' In-range ingress movements, one row per ingreso. SALDOINGRESO is 0, so the loop's >= 0
        ' tests pass but the 123/321 branches ignore them. Style 103 renders FECHA as dd/mm/yyyy
        ' text.
        sql = sql & " SELECT 1 AS MOVIMIENTO, 0 AS SALDOINGRESO,  " & vbNewLine
        sql = sql & "CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA, " & vbNewLine
        sql = sql & "CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " & vbNewLine
        sql = sql & "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbNewLine
        sql = sql & "CI.CODINGRESO AS NUMERO, CI.OBSERVACION AS OBSERVACION, " & vbNewLine
        sql = sql & "RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbNewLine
        sql = sql & "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbNewLine
        sql = sql & "CI.COTIZACION1 AS COTIZACION,  " & vbNewLine
        ' Movement amount. With vuelto 0 it uses the detail total, or IMPORTE when no detail
        ' exists, because SUM over no rows is NULL. Otherwise it uses the detail total minus
        ' vuelto, falling back to IMPORTE minus vuelto. For example, detail 60 + 50 with vuelto 10
        ' gives 100.
        sql = sql & "CASE CI.VUELTO WHEN 0 then ISNULL((SELECT SUM(CFC.IMPORTE) FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO), (CI.IMPORTE)) WHEN NULL then ISNULL(CI.IMPORTE, 0) ELSE ISNULL((SELECT SUM(CFC.IMPORTE) FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO) - ISNULL(CI.VUELTO, 0), CI.IMPORTE - ISNULL(CI.VUELTO, 0)) END AS IMPORTE, " & vbNewLine
        ' Same amount multiplied by the movement's own rate. The loop divides this by the report
        ' rate when the currency differs from codMoneda.
        sql = sql & "CASE CI.VUELTO WHEN 0 THEN  (ISNULL((SELECT SUM(CFC.IMPORTE)FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO), CI.IMPORTE) * CI.COTIZACION1) WHEN NULL THEN ISNULL(CI.IMPORTE, 0) * CI.COTIZACION1 ELSE ((ISNULL((SELECT SUM(CFC.IMPORTE) FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO), CI.IMPORTE) - ISNULL(CI.VUELTO, 0)) * CI.COTIZACION1) END AS IMPORTEINFORME, " & vbNewLine
        sql = sql & "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO " & vbNewLine
        sql = sql & "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL /*, CAJAINGRESOS CI, TIPOEGRESO TE, MONEDA M, COBRADOR CB, TIPOFORMACOBRO F*/ " & vbNewLine
        sql = sql & "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbNewLine
        sql = sql & "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbNewLine
        sql = sql & "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO " & vbNewLine
        sql = sql & "WHERE /*CI.TIPOINGRESO = 1 */" & vbNewLine
        sql = sql & "CI.CODEMPRESA = " & empCodigo & " " & vbNewLine
        sql = sql & condicionesIngreso & " " & vbNewLine
        sql = sql & "UNION ALL " & vbNewLine
        ' In-range egress movements, using the egress amount as is and its rate-multiplied value
        ' for conversion.
        sql = sql & " SELECT 2 AS MOVIMIENTO, 0 AS SALDOINGRESO, " & vbNewLine
        sql = sql & "CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & vbNewLine
        sql = sql & "CAST(CE.FECHAMOVIMIENTO AS DATETIME) AS FECHAORDEN, " & vbNewLine
        sql = sql & "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbNewLine
        sql = sql & "CE.CODEGRESO AS NUMERO, CE.OBSERVACION AS OBSERVACION, " & vbNewLine
        sql = sql & "RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbNewLine
        sql = sql & "CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbNewLine
        sql = sql & "CE.COTIZACION1 AS COTIZACION, CE.IMPORTE AS IMPORTE, (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & vbNewLine
        sql = sql & "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO " & vbNewLine
        sql = sql & "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbNewLine
        sql = sql & "INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbNewLine
        sql = sql & "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbNewLine
        sql = sql & "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbNewLine
        sql = sql & "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbNewLine
        sql = sql & "WHERE /*CI.TIPOINGRESO = 1 */" & vbNewLine
        sql = sql & "CE.CODEMPRESA = " & empCodigo & " " & vbNewLine
        sql = sql & condicionesEgreso & " " & vbNewLine
        ' This order drives the loop. Rows are grouped by box label, then by date, so the balance
        ' rows come first. Within a box the first balance row resets the counters, and MOVIMIENTO
        ' breaks ties on the same date and payment form.
        sql = sql & "ORDER BY CAJA, FECHAORDEN, NUMFORCOBRO, MOVIMIENTO, NUMERO"
        Try
            ' Loads the report's table layout from the path in direccion. The loop then indexes
            ' Detalle and Cabecera by name, so both must exist after this call.
            ds.ReadXml(direccion)
            ' Opens the shared connection. The Finally block closes it again even when the query
            ' or the loop throws.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' @desdeFecha is both the label of the balance rows and the cutoff in the change
            ' subquery. A Nothing value is sent as an empty string.
            cmd.Parameters.AddWithValue("@desdeFecha", If(desdeFecha, ""))
            ' A non-numeric cotizacion throws here and is reported through the Catch, leaving
            ' Detalle empty.
            cmd.Parameters.AddWithValue("@cotizacion", CDec(cotizacion))
            cmd.CommandTimeout = 999999999
            dr = cmd.ExecuteReader
            vContador = 0
            Dim saldoIngreso As Decimal = 0
            Dim saldoEgreso As Decimal = 0
            Dim vSaldoFinal As Decimal = 0
            Dim Mov As Integer = 0
            Dim Contador2 As Integer = 0
            Dim vFecha As String
            Dim vCaja As String
            Dim vCajaAnterior As String = ""
            ' Per-box state machine. vContador counts distinct balance kinds seen (0, 1 or 2), and
            ' Contador2 counts 123 rows so the two ingress blocks count only once. saldoIngreso
            ' and saldoEgreso accumulate the opening amounts until a balance row is emitted.
            Do While dr.Read
                ' Boxes are told apart by their text label, which is also the first sort key.
                If dr("CAJA") <> vCajaAnterior Then
                    'otra caja: su saldo anterior se cuenta desde cero
                    vCajaAnterior = dr("CAJA")
                    vContador = 0
                    Contador2 = 0
                    saldoIngreso = 0
                    saldoEgreso = 0
                End If
                ' Negative balance sums are neither counted nor added, so a box whose only earlier
                ' total is negative is treated as having no balance of that kind.
                If dr("SALDOINGRESO") >= 0 Then
                    If dr("MOVIMIENTO") = 123 Then
                        Contador2 += 1
                        ' Only the first 123 row for a box advances vContador. A second one, from
                        ' the detail block, just adds to saldoIngreso.
                        If Contador2 = 1 Then
                            vContador += 1
                        End If
                        saldoIngreso += dr("SALDOINGRESO")
                        vFecha = dr("FECHA")
                        vCaja = dr("CAJA")
                    End If
                End If
                If dr("SALDOINGRESO") >= 0 Then
                    If dr("MOVIMIENTO") = 321 Then
                        vContador += 1
                        saldoEgreso += dr("SALDOINGRESO")
                        vFecha = dr("FECHA")
                        vCaja = dr("CAJA")
                    End If
                End If
                ' Once both kinds are seen, a balance row with the net opening figure is prepared
                ' and then added at the end of the iteration. For example, 123 with 100 followed
                ' by 321 with 30 gives Numero6 = 70 and Numero5 = 321.
                If dr("MOVIMIENTO") = 123 Or dr("MOVIMIENTO") = 321 Then
                    If vContador = 2 Then
                        row = ds.Tables("Detalle").NewRow
                        row("Campo1") = dr("FECHA")
                        row("Campo2") = dr("CAJA")
                        row("Campo9") = desdeFecha
                        vSaldoFinal = saldoIngreso - saldoEgreso
                        row("Numero6") = saldoIngreso - saldoEgreso
                        row("Numero5") = dr("MOVIMIENTO")
                        saldoIngreso = 0
                        saldoEgreso = 0
                    End If
                End If
                ' Handles movement rows (tags 1 and 2). Before the box's first movement it emits
                ' any balance row not yet written.
                If Not dr("MOVIMIENTO") = 123 And Not dr("MOVIMIENTO") = 321 Then
                    ' No balance rows came for this box, so a zero opening balance dated
                    ' desdeFecha is written and tagged 123.
                    If vContador = 0 Then
                        row = ds.Tables("Detalle").NewRow
                        Dim fecha As Date = CDate(desdeFecha).AddDays(-1)
                        row("Campo1") = desdeFecha
                        row("Campo2") = dr("CAJA")
                        row("Campo9") = desdeFecha
                        vSaldoFinal = 0
                        row("Numero6") = vSaldoFinal
                        row("Numero5") = 123
                        saldoIngreso = 0
                        saldoEgreso = 0
                        ds.Tables("Detalle").Rows.Add(row)
                    End If
                    'Utilizo para ingresar la primera fila, inventada, ya que ahora no la necesita mas
                    If vContador = 1 Then
                        row = ds.Tables("Detalle").NewRow
                        row("Campo1") = vFecha
                        row("Campo2") = vCaja
                        row("Campo9") = desdeFecha
                        vSaldoFinal = saldoIngreso - saldoEgreso
                        row("Numero6") = saldoIngreso - saldoEgreso
                        If saldoIngreso > 0 Then
                            row("Numero5") = 123
                        Else
                            row("Numero5") = 321
                        End If
                        saldoIngreso = 0
                        saldoEgreso = 0
                        ds.Tables("Detalle").Rows.Add(row)
                    End If
                    ' Setting the counter to 2 stops later movements of the same box from emitting
                    ' further balance rows and makes the Add below fire for each movement.
                    vContador = 2
                    row = ds.Tables("Detalle").NewRow
                    row("Campo1") = dr("FECHA")
                    row("Campo9") = desdeFecha
                    row("Campo2") = dr("CAJA")
                    row("Campo3") = dr("NUMCONCEPTO")
                    row("Campo4") = dr("CONCEPTO")
                    row("Campo5") = dr("NUMMONEDA")
                    row("Campo6") = dr("OBSERVACION")
                    row("Campo7") = dr("NUMFORCOBRO")
                    row("Campo8") = dr("DESFORCOBRO")

                    row("Numero1") = dr("NUMERO")
                    row("Numero2") = dr("COTIZACION")
                    row("Numero3") = dr("IMPORTE")
                    ' In the report currency the raw amount is shown. Otherwise the
                    ' rate-multiplied amount is divided by the report rate and rounded to
                    ' canDecimales. For example, 750 / 40 with 2 decimals gives 18.75.
                    If codMoneda = dr("CODMONEDA") Then
                        row("Numero4") = dr("IMPORTE")
                    Else
                        row("Numero4") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                    row("Numero5") = dr("MOVIMIENTO")
                    ' Each movement row carries the box's opening balance, not a running total.
                    row("Numero6") = vSaldoFinal
                    saldoIngreso = 0
                    saldoEgreso = 0
                End If
                ' Adds whichever row was built during this iteration: a full balance row or a
                ' movement row. A box that has only one kind of balance and no movements therefore
                ' never gets its balance row written.
                If vContador = 2 Then
                    ds.Tables("Detalle").Rows.Add(row)
                End If
            Loop
            ' Single header row with the company, the requested date and box ranges, and the
            ' currency and rate as passed in.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Numero2") = cotizacion

            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' Errors are only shown to the user. The DataSet is still returned with whatever rows
            ' were added before the failure.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Returns the shared DataSet itself, which the next call to this method clears again.
        Return ds
    End Function

#End Region
End Class
