Imports Funcion
Imports bd
Imports System.Data.SqlClient

Partial Public Class Informes

    ''' <summary>
    ''' Builds a cash statement per box: an opening balance from movements before the period, then
    ''' each ingress and egress in the period. The query yields summary rows (MOVIMIENTO 123 for
    ''' prior ingresses, 321 for prior egresses, with the amount in SALDOINGRESO) and detail rows
    ''' (MOVIMIENTO 1 ingress, 2 egress, SALDOINGRESO 0). All rows go into the local table dt. A
    ''' loop then turns each box's summaries into one balance row in Detalle and copies its detail
    ''' rows after it, each repeating that balance.
    ''' </summary>
    Public Function infExtractoCaja(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, ByVal fechaAnteriorIng As String, ByVal fechaAnteriorEgr As String, ByVal condicionesCaja As String) As DataSet

        ' Holds the whole result, so the loop can look at the previous and next rows, which a
        ' forward-only reader cannot do.
        Dim dt As New DataTable("CAJAS")

        Dim c As Integer = 0

        ds.Clear()

        sql = ""

        sql = sql & "   " &
                    "/*SELECT 123 AS MOVIMIENTO, /*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbCrLf &
                    " CASE MAX(CI.CODMONEDA) WHEN " & codMoneda & " " & vbCrLf &
                    " THEN ISNULL(SUM(CI.IMPORTE),0) - isnull(SUM(ci.vuelto), 0) " & vbCrLf &
                    " ELSE " & vbCrLf &
                    "      ISNULL(SUM(CI.IMPORTE / @cotizacion), 0) - isnull(SUM(ci.vuelto / @cotizacion), 0) " & vbCrLf &
                    "      End " & vbCrLf &
                    " AS SALDOINGRESO, " & vbCrLf &
                    " @desdeFecha AS FECHA, " & vbCrLf &
                    "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & vbCrLf &
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, " & vbCrLf &
                    "1 AS NUMERO, NULL AS OBSERVACION, " & vbCrLf &
                    "NULL AS NUMCONCEPTO, NULL AS CONCEPTO, " & vbCrLf &
                    " MAX(CI.CODMONEDA) AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA, " & vbCrLf &
                    "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME, " & vbCrLf &
                    "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO " & vbCrLf &
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf &
                    " INNER JOIN TIPOCAJA TC ON TC.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf &
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf &
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf &
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                    "WHERE CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO /*AND IMPORTE < 0*/) = 0 AND " & vbCrLf &
                    "CI.CODEMPRESA = " & empCodigo & " AND M.NUMMONEDA = 'GS' " & vbCrLf &
                    "" & fechaAnteriorIng & " " & vbCrLf &
                    "  " & vbCrLf &
                     "" & condicionesCaja & " " & vbCrLf &
                    "GROUP BY CI.NUMCAJA " & vbCrLf &
                    "--------------------------------------INGRESOS DISTINTO A GS--------------------------------------------------------------------------" & vbCrLf &
                    "  UNION All*/ SELECT 123 AS MOVIMIENTO, /*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbCrLf &
                    " ISNULL(SUM(CASE CI.CODMONEDA WHEN " & codMoneda & " " & vbCrLf &
                    " THEN CI.IMPORTE - isnull(ci.vuelto, 0) " & vbCrLf &
                    " ELSE " & vbCrLf &
                    "      (CI.IMPORTE - isnull(ci.vuelto, 0)) * ci.cotizacion1 / @cotizacion " & vbCrLf &
                    "      End), 0) " & vbCrLf &
                    " AS SALDOINGRESO, " & vbCrLf &
                    " @desdeFecha AS FECHA, " & vbCrLf &
                    "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & vbCrLf &
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, " & vbCrLf &
                    "1 AS NUMERO, NULL AS OBSERVACION, " & vbCrLf &
                    "NULL AS NUMCONCEPTO, NULL AS CONCEPTO, " & vbCrLf &
                    " MAX(CI.CODMONEDA) AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA, " & vbCrLf &
                    "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME, " & vbCrLf &
                    "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO " & vbCrLf &
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf &
                    " INNER JOIN TIPOCAJA TC ON TC.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf &
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf &
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf &
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                    "WHERE CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO /*AND IMPORTE < 0*/) = 0 AND " & vbCrLf &
                    "CI.CODEMPRESA = " & empCodigo & " /*AND M.NUMMONEDA <> 'GS' */" & vbCrLf &
                    "" & fechaAnteriorIng & " " & vbCrLf &
                    "  " & vbCrLf &
                     "" & condicionesCaja & " " & vbCrLf &
                    "GROUP BY CI.NUMCAJA " & vbCrLf &
                    "---------------------------------------------------------------------------------------------------------------- " & vbCrLf &
                     "-- ESTE UNION ES PARA LAS INGRESOS QUE TIENEN DETALLE, CAJAFORMACOBRO---------------------------------------- " & vbCrLf &
                    "  " & vbCrLf &
                    "UNION ALL  " & vbCrLf &
                    "        " & vbCrLf &
                    "SELECT 123 AS MOVIMIENTO, /*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/  " & vbCrLf &
                    "ISNULL(SUM(CASE CI.CODMONEDA WHEN " & codMoneda & "  " & vbCrLf &
                    " THEN   " & vbCrLf &
                     "CFC.IMPORTE " & vbCrLf &
                    "ELSE  " & vbCrLf &
                    "CFC.IMPORTE* CI.COTIZACION1 / @cotizacion " & vbCrLf &
                    "       End), 0) - " & vbCrLf &
                    "(SELECT ISNULL(SUM(CASE CI2.CODMONEDA WHEN " & codMoneda & " THEN VUELTO ELSE VUELTO*ci2.cotizacion1 / @cotizacion END),0) FROM CAJAINGRESOS CI2 WHERE NUMCAJA = CI.NUMCAJA" &
                    " AND FECINGRESO < @desdeFecha AND " &
                    "(SELECT COUNT(*) FROM CAJAFORMACOBRO cfc3 WHERE cfc3.CODINGRESO = CI2.CODINGRESO) > 0)  " & vbCrLf &
                    "AS SALDOINGRESO,  " & vbCrLf &
                    "    @desdeFecha AS FECHA,  " & vbCrLf &
                    "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN,  " & vbCrLf &
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA,  " & vbCrLf &
                    "1 AS NUMERO, NULL AS OBSERVACION,  " & vbCrLf &
                    "NULL AS NUMCONCEPTO, NULL AS CONCEPTO,  " & vbCrLf &
                    "MAX(CI.CODMONEDA) AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA,  " & vbCrLf &
                    "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME,  " & vbCrLf &
                    "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO  " & vbCrLf &
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf &
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA  " & vbCrLf &
                    "INNER JOIN CAJAFORMACOBRO CFC ON CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf &
                    " INNER JOIN TIPOCAJA TC ON TC.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf &
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO  " & vbCrLf &
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA  " & vbCrLf &
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR  " & vbCrLf &
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO  " & vbCrLf &
                    "WHERE (CI.IMPORTE IS NULL OR (CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO"
        ' The statement continues here. The second 123 summary sums the CAJAFORMACOBRO lines of
        ' detailed ingresses, restated the same way, minus the change of the box's detailed
        ' ingresses dated before @desdeFecha. The 321 summary sums prior egresses. After a
        ' commented-out egress summary come MOVIMIENTO 1 rows, whose amount is the CAJAFORMACOBRO
        ' sum or, without lines, CI.IMPORTE, less the change when VUELTO is nonzero. MOVIMIENTO 2
        ' rows follow them.
        sql = sql & "/* AND IMPORTE < 0*/) > 0)) AND  " & vbCrLf &
                    "CI.CODEMPRESA = " & empCodigo & " " & vbCrLf &
                    "" & fechaAnteriorIng & " " & vbCrLf &
                    "  " & vbCrLf &
                     "" & condicionesCaja & " " & vbCrLf &
                    "GROUP BY CI.NUMCAJA  " & vbCrLf &
                  "----------------------------------------------------------------------------------------------------------------" & vbCrLf &
                  "---------------------------------------------EGRESOS QUE NO SON EN GS------------------------------------------------------------------- " & vbCrLf &
                    "UNION ALL " & vbCrLf &
                    "SELECT 321 AS MOVIMIENTO, /*ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbCrLf &
                    " ISNULL(SUM(CASE CE.CODMONEDA WHEN " & codMoneda & " " & vbCrLf &
                    " THEN CE.IMPORTE " & vbCrLf &
                    " ELSE " & vbCrLf &
                    "      CE.IMPORTE * CE.COTIZACION1 / @cotizacion " & vbCrLf &
                    "      End), 0) " & vbCrLf &
                    " AS SALDOINGRESO, " & vbCrLf &
                    " @desdeFecha AS FECHA, " & vbCrLf &
                    "MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, " & vbCrLf &
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, " & vbCrLf &
                    "2 AS NUMERO, NULL AS OBSERVACION, " & vbCrLf &
                    "NULL AS NUMCONCEPTO, NULL AS CONCEPTO, " & vbCrLf &
                    "MAX(CE.CODMONEDA) AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA, " & vbCrLf &
                    "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME, " & vbCrLf &
                    "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO " & vbCrLf &
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                    "INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA " & vbCrLf &
                    " INNER JOIN TIPOCAJA TC ON TC.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf &
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                    "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf &
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf &
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                    "WHERE /*CI.TIPOINGRESO = 1 */" & vbCrLf &
                    "CE.CODEMPRESA = " & empCodigo & " /*and M.NUMMONEDA <> 'GS'*/ " & vbCrLf &
                    "" & fechaAnteriorEgr & " " & vbCrLf &
                    "" & condicionesCaja & " " & vbCrLf &
                    "GROUP BY CE.NUMCAJA " & vbCrLf &
                   "----------------------------------------------------------------------------------------------------------------" & vbCrLf &
                   "---------------------------------------------EGRESOS QUE SON EN GS------------------------------------------------------------------- " & vbCrLf &
                    "/*UNION ALL " & vbCrLf &
                    "SELECT 321 AS MOVIMIENTO, /*ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbCrLf &
                    " CASE MAX(CE.CODMONEDA) WHEN " & codMoneda & " " & vbCrLf &
                    " THEN ISNULL(SUM(CE.IMPORTE),0) " & vbCrLf &
                    " ELSE " & vbCrLf &
                    "      ISNULL(SUM(CE.IMPORTE / @cotizacion), 0) " & vbCrLf &
                    "      End " & vbCrLf &
                    " AS SALDOINGRESO, " & vbCrLf &
                    " @desdeFecha AS FECHA, " & vbCrLf &
                    "MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, " & vbCrLf &
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, " & vbCrLf &
                    "2 AS NUMERO, NULL AS OBSERVACION, " & vbCrLf &
                    "NULL AS NUMCONCEPTO, NULL AS CONCEPTO, " & vbCrLf &
                    "MAX(CE.CODMONEDA) AS CODMONEDA, NULL AS NUMMONEDA, NULL AS DESMONEDA, " & vbCrLf &
                    "NULL AS COTIZACION, NULL AS IMPORTE, NULL AS IMPORTEINFORME, " & vbCrLf &
                    "NULL AS NUMFORCOBRO, NULL AS DESFORCOBRO " & vbCrLf &
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                    "INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA " & vbCrLf &
                    " INNER JOIN TIPOCAJA TC ON TC.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf &
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                    "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf &
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf &
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                    "WHERE /*CI.TIPOINGRESO = 1 */" & vbCrLf &
                    "CE.CODEMPRESA = " & empCodigo & " and M.NUMMONEDA = 'GS' " & vbCrLf &
                    "" & fechaAnteriorEgr & " " & vbCrLf &
                    "" & condicionesCaja & " " & vbCrLf &
                    "GROUP BY CE.NUMCAJA " & vbCrLf &
                    " */ " & vbCrLf &
                    "UNION ALL " & vbCrLf &
                    " SELECT 1 AS MOVIMIENTO, 0 AS SALDOINGRESO,  " & vbCrLf &
                    "CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA, " & vbCrLf &
                    "CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " & vbCrLf &
                    "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbCrLf &
                    "CI.CODINGRESO AS NUMERO, CI.OBSERVACION AS OBSERVACION, " & vbCrLf &
                    "RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf &
                    "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf &
                    "CI.COTIZACION1 AS COTIZACION,  " & vbCrLf &
                    "CASE CI.VUELTO WHEN 0 then ISNULL((SELECT SUM(CFC.IMPORTE) FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO), (CI.IMPORTE)) WHEN NULL then ISNULL(CI.IMPORTE, 0) ELSE ISNULL((SELECT SUM(CFC.IMPORTE) FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO) - ISNULL(CI.VUELTO, 0), CI.IMPORTE - ISNULL(CI.VUELTO, 0)) END AS IMPORTE, " & vbCrLf &
                    "CASE CI.VUELTO WHEN 0 THEN  (ISNULL((SELECT SUM(CFC.IMPORTE)FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO), CI.IMPORTE) * CI.COTIZACION1) WHEN NULL THEN ISNULL(CI.IMPORTE, 0) * CI.COTIZACION1 ELSE ((ISNULL((SELECT SUM(CFC.IMPORTE) FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO), CI.IMPORTE) - ISNULL(CI.VUELTO, 0)) * CI.COTIZACION1) END AS IMPORTEINFORME, " & vbCrLf &
                    "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO " & vbCrLf &
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL /*, CAJAINGRESOS CI, TIPOEGRESO TE, MONEDA M, COBRADOR CB, TIPOFORMACOBRO F*/ " & vbCrLf &
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf &
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf &
                     " INNER JOIN TIPOCAJA TC ON TC.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf &
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf &
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                    "WHERE /*CI.TIPOINGRESO = 1 */" & vbCrLf &
                    "CI.CODEMPRESA = " & empCodigo & " " & vbCrLf &
                    "" & condicionesIngreso & " " & vbCrLf &
                    "UNION ALL " & vbCrLf &
                    " SELECT 2 AS MOVIMIENTO, 0 AS SALDOINGRESO, " & vbCrLf &
                    "CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & vbCrLf &
                    "CAST(CE.FECHAMOVIMIENTO AS DATETIME) AS FECHAORDEN, " & vbCrLf &
                    "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbCrLf &
                    "CE.CODEGRESO AS NUMERO, CE.OBSERVACION AS OBSERVACION, " & vbCrLf &
                    "RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf &
                    "CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf &
                    "CE.COTIZACION1 AS COTIZACION, CE.IMPORTE AS IMPORTE, (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf &
                    "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO " & vbCrLf &
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf &
                    "INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA " & vbCrLf &
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                    "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf &
                    " INNER JOIN TIPOCAJA TC ON TC.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf &
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf &
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                    "WHERE /*CI.TIPOINGRESO = 1 */" & vbCrLf &
                    "CE.CODEMPRESA = " & empCodigo & " " & vbCrLf &
                    "" & condicionesEgreso & " " & vbCrLf &
                     "ORDER BY CAJA, FECHAORDEN,  NUMFORCOBRO, MOVIMIENTO, NUMERO"

        Try
            ds.ReadXml(direccion)

            ' sqlc is opened through ser here and handed back in Finally whether or not the fill
            ' succeeds.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The shared cmd may still hold parameters from an earlier call, so they are cleared
            ' before the two used here are added.
            cmd.Parameters.Clear()
            ' @desdeFecha becomes the FECHA of every summary row and the cut-off for the change
            ' subtracted in the second ingress summary. A Nothing date is sent as an empty string.
            cmd.Parameters.AddWithValue("@desdeFecha", If(desdeFecha, ""))
            ' CDec throws when cotizacion is not numeric. The Catch then reports it, and Detalle
            ' stays empty.
            cmd.Parameters.AddWithValue("@cotizacion", CDec(cotizacion))
            ' The timeout is in seconds, effectively letting the query run without limit.
            cmd.CommandTimeout = 999999999
            da = New SqlDataAdapter(cmd)
            ' The adapter opens and reads the whole result into dt in one call. Every later
            ' decision is made on dt, not on the reader.
            da.Fill(dt)

            ' vContador is the per-box state of the balance row: 0 means nothing accumulated, 1
            ' means some summaries summed but not written, and 2 means written, so detail rows may
            ' be added.
            vContador = 0
            Dim decIngresos As Decimal = 0
            Dim decEgresos As Decimal = 0
            Dim decSaldo As Decimal = 0
            Dim intTipoRecibo As Integer = 0

            ' intVueltoIng and intVueltoEgr hold how many 123 and 321 summaries the current box
            ' has. The DistGs counters track how many of them have been summed so far.
            Dim intVueltoIng As Integer = 0
            Dim intVueltoEgr As Integer = 0
            Dim intVueltoDistGsIng As Integer = 0
            Dim intVueltoDistGsEgr As Integer = 0

            Dim i As Integer = 0
            Dim intCajaAnterior As Integer = 0


            Dim intCajaVuelta As Integer = 0
            Dim vFecha As String
            Dim vCaja As String

            Dim vCajaNull As String = ""
            Dim blnTipoReciboImp As Boolean = False


            ' For each row c, the inner loop rescans the whole table, so the work grows with the
            ' square of the row count.
            For c = 0 To dt.Rows.Count - 1
                'buscamos si es true o false
                For i = 0 To dt.Rows.Count - 1
                    'Si es la misma caja, cuenta cada UNION que tiene
                    If c <> 0 Then 'Sino es la primera fila
                        ' On the first row of a new box, the counters reset only if
                        ' blnTipoReciboImp is False. That holds when the previous box had at least
                        ' two rows. The flag is then set True, so later passes of the inner loop
                        ' for the same c do not reset again.
                        If dt.Rows(c).Item("caja") = dt.Rows(c - 1).Item("caja") Then
                            intCajaVuelta = -1
                            blnTipoReciboImp = False
                        Else
                            intCajaVuelta = 0
                            If blnTipoReciboImp = False Then

                                intVueltoIng = 0
                                intVueltoEgr = 0
                                vContador = 0   'reinicio contador sino ocupo una linea extra
                            End If
                            blnTipoReciboImp = True
                        End If
                    End If


                    ' Counting happens only on a box's first row, and on row 0, where
                    ' intCajaVuelta keeps its initial 0. intVueltoIng receives the box's number of
                    ' 123 rows and intVueltoEgr its number of 321 rows.
                    If intCajaVuelta >= 0 And dt.Rows(c).Item("caja") = dt.Rows(i).Item("caja") Then
                        'contabilizo los vueltos
                        'si es por vuelto en ingresos que es igual a GS o distinto a GS
                        If dt.Rows(i).Item("MOVIMIENTO") = 123 Then
                            intVueltoIng = intVueltoIng + 1
                            'si es por vuelto en egresos que es igual a GS o distinto a GS
                        ElseIf dt.Rows(i).Item("MOVIMIENTO") = 321 Then
                            intVueltoEgr = intVueltoEgr + 1
                        End If
                    End If
                Next

                ' With two ingress summaries, the first nonzero one only moves intVueltoDistGsIng
                ' to 1, and the second raises vContador. With one, vContador rises at once. Detail
                ' rows have SALDOINGRESO 0 and skip this.
                If dt.Rows(c).Item("SALDOINGRESO") <> 0 Then
                    If dt.Rows(c).Item("MOVIMIENTO") = 123 Then

                        If intVueltoIng = 2 Then
                            intVueltoDistGsIng = intVueltoDistGsIng + 1
                            If intVueltoDistGsIng = 2 Then
                                vContador = vContador + 1
                                intVueltoDistGsIng = 0
                            End If
                        ElseIf intVueltoIng = 1 Then
                            intVueltoDistGsIng = intVueltoDistGsIng + 1
                            If intVueltoDistGsIng = 1 Then
                                vContador = vContador + 1
                                intVueltoDistGsIng = 0
                            End If
                        End If

                        ' Summary amounts build up until the balance row is written. vFecha and
                        ' vCaja remember their origin for the fallback row further down.
                        decIngresos = decIngresos + dt.Rows(c).Item("SALDOINGRESO")
                        vFecha = dt.Rows(c).Item("FECHA")
                        vCaja = dt.Rows(c).Item("CAJA")
                    End If
                End If

                ' vCajaNull records the box of a row whose next row belongs to another box.
                If c < dt.Rows.Count - 1 Then
                    If dt.Rows(c).Item("caja") <> dt.Rows(c + 1).Item("caja") Then
                        vCajaNull = dt.Rows(c).Item("caja")
                    End If
                End If

                ' Egress summaries use the same counting and add to decEgresos instead.
                If dt.Rows(c).Item("SALDOINGRESO") <> 0 Then
                    If dt.Rows(c).Item("MOVIMIENTO") = 321 Then

                        If intVueltoEgr = 2 Then
                            intVueltoDistGsEgr = intVueltoDistGsEgr + 1
                            If intVueltoDistGsEgr = 2 Then
                                vContador = vContador + 1
                                intVueltoDistGsEgr = 0
                            End If
                        ElseIf intVueltoEgr = 1 Then
                            intVueltoDistGsEgr = intVueltoDistGsEgr + 1
                            If intVueltoDistGsEgr = 1 Then
                                vContador = vContador + 1
                                intVueltoDistGsEgr = 0
                            End If
                        End If

                        decEgresos = decEgresos + dt.Rows(c).Item("SALDOINGRESO")
                        vFecha = dt.Rows(c).Item("FECHA")
                        vCaja = dt.Rows(c).Item("CAJA")
                    End If
                    'si no existe un vuelto anterior, agrego linea
                    'mas para ponerle el saldo anterior
                End If

                ' A summary row writes the balance once vContador is 2, or when it is 1 and the
                ' next row is a detail row or there is no next row. For example, ingress summary
                ' 500 followed by egress summary 200: after the first, vContador is 1 and the next
                ' row is a summary, so nothing is written. The egress raises vContador to 2, and
                ' the balance row gets Numero6 = 300 and Numero5 = 321.
                If dt.Rows(c).Item("MOVIMIENTO") = 123 Or dt.Rows(c).Item("MOVIMIENTO") = 321 Then
                    If vContador = 1 Then
                        If c < dt.Rows.Count - 1 Then
                            If dt.Rows(c + 1).Item("MOVIMIENTO") = 1 Or dt.Rows(c + 1).Item("MOVIMIENTO") = 2 Then
                                vContador = 2
                            End If
                        Else
                            If dt.Rows(c).Item("MOVIMIENTO") = 123 Or dt.Rows(c).Item("MOVIMIENTO") = 321 Then
                                vContador = 2
                            End If
                        End If
                    End If

                    ' Numero5 takes the MOVIMIENTO of the summary that completed the balance.
                    ' decSaldo keeps the net, so this box's detail rows can repeat it.
                    If vContador = 2 Then


                        row = ds.Tables("Detalle").NewRow
                        row.Item("Campo1") = dt.Rows(c).Item("FECHA")
                        row.Item("Campo2") = dt.Rows(c).Item("CAJA")
                        row.Item("Campo9") = desdeFecha
                        decSaldo = decIngresos - decEgresos
                        row.Item("Numero6") = decIngresos - decEgresos
                        row.Item("Numero5") = dt.Rows(c).Item("MOVIMIENTO")
                        decIngresos = 0
                        decEgresos = 0
                    End If
                End If

                ' Detail rows. A box with no nonzero prior movement reaches its first detail row
                ' with vContador 0. A zero opening row dated desdeFecha, with Numero5 123, is
                ' therefore added first.
                If Not dt.Rows(c).Item("MOVIMIENTO") = 123 And Not dt.Rows(c).Item("MOVIMIENTO") = 321 Then
                    If vContador = 0 Then
                        row = ds.Tables("Detalle").NewRow
                        ' Converting desdeFecha to Date throws when the text is not a valid date,
                        ' which sends control to the Catch.
                        Dim vFechaIng As Date = desdeFecha
                        vFechaIng = vFechaIng.AddDays(-1)
                        row.Item("Campo1") = desdeFecha
                        row.Item("Campo2") = dt.Rows(c).Item("CAJA")
                        row.Item("Campo9") = desdeFecha
                        decSaldo = 0
                        row.Item("Numero6") = decSaldo
                        row.Item("Numero5") = 123
                        decIngresos = 0
                        decEgresos = 0
                        ds.Tables("Detalle").Rows.Add(row)
                    End If

                    ' A balance that was summed but not yet written is written now from vFecha and
                    ' vCaja. It is tagged 123 when decIngresos is positive and 321 otherwise.
                    If vContador = 1 Then
                        row = ds.Tables("Detalle").NewRow
                        row.Item("Campo1") = vFecha
                        row.Item("Campo2") = vCaja
                        row.Item("Campo9") = desdeFecha
                        decSaldo = decIngresos - decEgresos
                        row.Item("Numero6") = decIngresos - decEgresos
                        If decIngresos > 0 Then
                            row.Item("Numero5") = 123
                        Else
                            row.Item("Numero5") = 321
                        End If
                        decIngresos = 0
                        decEgresos = 0
                        ds.Tables("Detalle").Rows.Add(row)
                    End If

                    ' Setting 2 lets the check after this block add the detail row, and keeps
                    ' later rows of the same box from getting another opening row.
                    vContador = 2
                    row = ds.Tables("Detalle").NewRow
                    row.Item("Campo1") = dt.Rows(c).Item("FECHA")
                    row.Item("Campo9") = desdeFecha
                    row.Item("Campo2") = dt.Rows(c).Item("CAJA")
                    row.Item("Campo3") = dt.Rows(c).Item("NUMCONCEPTO")
                    row.Item("Campo4") = dt.Rows(c).Item("CONCEPTO")
                    row.Item("Campo5") = dt.Rows(c).Item("NUMMONEDA")
                    row.Item("Campo6") = dt.Rows(c).Item("OBSERVACION")
                    row.Item("Campo7") = dt.Rows(c).Item("NUMFORCOBRO")
                    row.Item("Campo8") = dt.Rows(c).Item("DESFORCOBRO")
                    row.Item("Numero1") = dt.Rows(c).Item("NUMERO")
                    row.Item("Numero2") = dt.Rows(c).Item("COTIZACION")
                    row.Item("Numero3") = dt.Rows(c).Item("IMPORTE")
                    ' Numero4 is the amount in the report currency. In the same currency, IMPORTE
                    ' is rounded to canDecimales. Otherwise, the local IMPORTEINFORME is divided
                    ' by cotizacion: 10 at a rate of 7300 gives 73000, and with cotizacion 7300
                    ' Numero4 is 10.
                    If codMoneda = dt.Rows(c).Item("CODMONEDA") Then
                        row.Item("Numero4") = Math.Round(dt.Rows(c).Item("IMPORTE"), canDecimales)
                    Else
                        row.Item("Numero4") = Math.Round(dt.Rows(c).Item("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                    row.Item("Numero5") = dt.Rows(c).Item("MOVIMIENTO")
                    ' Each detail row repeats the box's opening balance in Numero6. The loop does
                    ' not add the detail amounts to it.
                    row.Item("Numero6") = decSaldo
                    decIngresos = 0
                    decEgresos = 0
                End If


                ' Adds the row built in this pass, whether a balance row or a detail row. After a
                ' summary row that left vContador below 2, nothing is added yet.
                If vContador = 2 Then
                    ds.Tables("Detalle").Rows.Add(row)
                End If
            Next

            ' One header row echoes the filters, the report currency and its rate.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo6") = moneda
            row.Item("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' The error is shown and swallowed, so ds is returned with the rows added before the
            ' failure.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds

    End Function


End Class
