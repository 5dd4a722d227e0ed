Imports System.Data.SqlClient
Imports Funcion.ConvertToDate
Imports Funcion.ConvierteLetras
Imports Funcion.FormatoNumero


Partial Public Class Informes

#Region "INFORMES BASICOS"


    '###################################################################################
    '#################### LISTADO SALDO ANTERIOR A UNA FECHA ###########################
    '###################################################################################
    Public Function infSaldoAnteriorCaja(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeTipoCaja As String, ByVal hastaTipoCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, ByVal fechaAnteriorIng As String, ByVal fechaAnteriorEgr As String, ByVal condicionesCaja As String, ByVal condicionesFechaIng As String, ByVal condicionesFechaEgr As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeCuenta As String, ByVal hastaCuenta As String, ByVal desdeCentro As String, ByVal hastaCentro As String) As DataSet

        'hay que sumar de egresos e ingresos (que no tengan detalle), los saldos hasta la fecha indicada
        ' y los saldos de solo ingresos q tiene detalle hasta la fecha indicada

        ds.Clear()
        sql = ""

        ' The codMoneda argument is overwritten here, so every CASE built below compares the
        ' caja's highest currency code with 1.
        codMoneda = 1

        ' Six SELECTs, each grouped by NUMCAJA, give one row per caja and kind of movement, tagged
        ' by MOVIMIENTO: 123 is income before the period, 321 expenses before it, 555 income in
        ' the period and 666 expenses in it. Income uses two SELECTs: entries without
        ' CAJAFORMACOBRO lines sum their own IMPORTE, and entries with lines sum those lines
        ' instead, so no entry counts twice. Amounts are multiplied by COTIZACION1, and income
        ' subtracts VUELTO. The fecha and condiciones strings follow AND-joined tests, so each
        ' must be empty or start with AND.
        sql = sql & "   SELECT 123 AS MOVIMIENTO,MAX(CT.CODTIPOCAJA) AS CODTIPOCAJA ,MAX(RTRIM(CT.NUMTIPOCAJA)) + ' ' + MAX(RTRIM(CT.DESTIPOCAJA)) as DESTIPOCAJA, " & _
                    "/*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbCrLf & _
                    " CASE MAX(CI.CODMONEDA) WHEN " & codMoneda & " " & vbCrLf & _
                    " THEN ISNULL(SUM(CI.IMPORTE * COTIZACION1),0) - isnull(SUM(ci.vuelto), 0) " & vbCrLf & _
                    " ELSE " & vbCrLf & _
                    "      ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1), 0) - isnull(SUM(ci.vuelto), 0) " & vbCrLf & _
                    "      End " & vbCrLf & _
                    " AS SALDOINGRESO, " & vbCrLf & _
                    " @desdeFecha AS FECHA, " & vbCrLf & _
                    "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & vbCrLf & _
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, MAX(c.NUMCAJA) as NUMCAJA  " & vbCrLf & _
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = C.CODPLANCUENTA " & _
                    " LEFT OUTER JOIN CENTROCOSTO CC ON CC.CODCENTRO = C.CODCENTRO " & _
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf & _
                    "INNER JOIN TIPOCAJA CT ON CT.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf & _
                    "WHERE CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO /*AND IMPORTE < 0*/) = 0 AND " & vbCrLf & _
                    "CI.CODEMPRESA = " & empCodigo & " " & vbCrLf & _
                    fechaAnteriorIng & " " & vbCrLf & _
                    "  " & vbCrLf & _
                    condicionesCaja & " " & vbCrLf & _
                    "GROUP BY CI.NUMCAJA " & vbCrLf & _
                    "----------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                    "---------------------------------------------------------------------------------------------------------------- " & vbCrLf & _
                    "-- ESTE UNION ES PARA LAS INGRESOS QUE TIENEN DETALLE, CAJAFORMACOBRO---------------------------------------- " & vbCrLf & _
                    "  " & vbCrLf & _
                    "UNION ALL  " & vbCrLf & _
                    "        " & vbCrLf & _
                    "SELECT 123 AS MOVIMIENTO,MAX(CT.CODTIPOCAJA) AS CODTIPOCAJA,MAX(RTRIM(CT.NUMTIPOCAJA)) + ' ' + MAX(RTRIM(CT.DESTIPOCAJA)) as DESTIPOCAJA,   " & vbCrLf & _
                    "CASE MAX(CI.CODMONEDA) WHEN 1  " & vbCrLf & _
                    " THEN   " & vbCrLf & _
                    "ISNULL( SUM(CFC.IMPORTE * CFC.COTIZACION1) , 0) - " & vbCrLf & _
                    "(SELECT ISNULL(SUM(VUELTO * COTIZACION1),0) FROM CAJAINGRESOS CI2 WHERE NUMCAJA = CI.NUMCAJA AND FECINGRESO < @desdeFecha AND (SELECT COUNT(*) FROM CAJAFORMACOBRO cfc3 WHERE cfc3.CODINGRESO = CI2.CODINGRESO) > 0)  " & vbCrLf & _
                    "ELSE  " & vbCrLf & _
                    "ISNULL(SUM(CFC.IMPORTE * CI.COTIZACION1), 0) - " & vbCrLf & _
                    "((SELECT ISNULL(SUM(VUELTO * COTIZACION1),0) FROM CAJAINGRESOS CI2 WHERE NUMCAJA = CI.NUMCAJA AND FECINGRESO < @desdeFecha AND (SELECT COUNT(*) FROM CAJAFORMACOBRO cfc3 WHERE cfc3.CODINGRESO = CI2.CODINGRESO) > 0)  ) " & vbCrLf & _
                    "       End " & vbCrLf & _
                    "AS SALDOINGRESO,  " & vbCrLf & _
                    "    @desdeFecha AS FECHA,  " & vbCrLf & _
                    "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN,  " & vbCrLf & _
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, MAX(c.NUMCAJA) as NUMCAJA  " & vbCrLf & _
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf & _
                    " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = C.CODPLANCUENTA " & _
                    " LEFT OUTER JOIN CENTROCOSTO CC ON CC.CODCENTRO = C.CODCENTRO " & _
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA  " & vbCrLf & _
                    "INNER JOIN CAJAFORMACOBRO CFC ON CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO  " & vbCrLf & _
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA  " & vbCrLf & _
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR  " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO  " & vbCrLf & _
                    "INNER JOIN TIPOCAJA CT ON CT.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf & _
                    "WHERE ((CI.IMPORTE IS NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO) > 0) OR (CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO) > 0)) AND   " & vbCrLf & _
                    "CI.CODEMPRESA = " & empCodigo & " " & vbCrLf & _
                    fechaAnteriorIng & " " & vbCrLf & _
                    "  " & vbCrLf & _
                    condicionesCaja & " " & vbCrLf & _
                    "GROUP BY CI.NUMCAJA  " & vbCrLf & _
                    "----------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                    "---------------------------------------------------------------------------------------------------------------- " & vbCrLf & _
                    "UNION ALL " & vbCrLf & _
                    "SELECT 321 AS MOVIMIENTO,MAX(CT.CODTIPOCAJA) AS CODTIPOCAJA, MAX(RTRIM(CT.NUMTIPOCAJA)) + ' ' + MAX(RTRIM(CT.DESTIPOCAJA)) as DESTIPOCAJA, " & _
                    "/*ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbCrLf & _
                    " CASE MAX(CE.CODMONEDA) WHEN " & codMoneda & " " & vbCrLf & _
                    " THEN ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1),0) " & vbCrLf & _
                    " ELSE " & vbCrLf & _
                    "      ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1), 0) " & vbCrLf & _
                    "      End " & vbCrLf & _
                    " AS SALDOINGRESO, " & vbCrLf & _
                    " @desdeFecha AS FECHA, " & vbCrLf & _
                    "MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, " & vbCrLf & _
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, MAX(c.NUMCAJA) as NUMCAJA" & vbCrLf & _
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = C.CODPLANCUENTA " & _
                    " LEFT OUTER JOIN CENTROCOSTO CC ON CC.CODCENTRO = C.CODCENTRO " & _
                    "INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                    "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf & _
                    "INNER JOIN TIPOCAJA CT ON CT.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf & _
                    "WHERE /*CI.TIPOINGRESO = 1 */" & vbCrLf & _
                    "CE.CODEMPRESA = " & empCodigo & " " & vbCrLf & _
                    fechaAnteriorEgr & " " & vbCrLf & _
                    condicionesCaja & " " & vbCrLf & _
                    "GROUP BY CE.NUMCAJA " & vbCrLf & _
                    "  " & vbCrLf & _
                    "       UNION ALL " & vbCrLf & _
                    "  " & vbCrLf & _
                    "SELECT 555 AS MOVIMIENTO,MAX(CT.CODTIPOCAJA) AS CODTIPOCAJA, MAX(RTRIM(CT.NUMTIPOCAJA)) + ' ' + MAX(RTRIM(CT.DESTIPOCAJA)) as DESTIPOCAJA, " & _
                    "/*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/ " & vbCrLf & _
                    "CASE MAX(CI.CODMONEDA) WHEN " & codMoneda & "  " & vbCrLf & _
                    "THEN ISNULL(SUM(CI.IMPORTE*cotizacion1),0) - isnull(SUM(ci.vuelto), 0) " & vbCrLf & _
                    "ELSE  " & vbCrLf & _
                    "    ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1), 0) - isnull(SUM(ci.vuelto), 0)  " & vbCrLf & _
                    "     End " & vbCrLf & _
                    "AS SALDOINGRESO,  " & vbCrLf & _
                    "      'fecha suma ing' AS FECHA,  " & vbCrLf & _
                    "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN,  " & vbCrLf & _
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, MAX(c.NUMCAJA) as NUMCAJA   " & vbCrLf & _
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf & _
                    " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = C.CODPLANCUENTA " & _
                    " LEFT OUTER JOIN CENTROCOSTO CC ON CC.CODCENTRO = C.CODCENTRO " & _
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA  " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO  " & vbCrLf & _
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA  " & vbCrLf & _
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR  " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO  " & vbCrLf & _
                    "INNER JOIN TIPOCAJA CT ON CT.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf & _
                    "WHERE CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO /*AND IMPORTE < 0*/) = 0 AND  " & vbCrLf & _
                    "       CI.CODEMPRESA = " & empCodigo & " " & vbCrLf & condicionesIngreso & " " & vbCrLf & _
                    condicionesCaja & " " & vbCrLf & _
                    "  " & vbCrLf & _
                    "GROUP BY CI.NUMCAJA  " & vbCrLf & _
                    "----------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                    "----------------------------------------------------------------------------------------------------------------  " & vbCrLf & _
                    "-- ESTE UNION ES PARA LAS INGRESOS QUE TIENEN DETALLE, CAJAFORMACOBRO----------------------------------------  " & vbCrLf & _
                    "  " & vbCrLf & _
                    "       UNION ALL " & vbCrLf & _
                    "  " & vbCrLf & _
                    "SELECT 555 AS MOVIMIENTO,MAX(CT.CODTIPOCAJA) AS CODTIPOCAJA, MAX(RTRIM(CT.NUMTIPOCAJA)) + ' ' + MAX(RTRIM(CT.DESTIPOCAJA)) as DESTIPOCAJA, " & _
                    "/*ISNULL(SUM(CI.IMPORTE * CI.COTIZACION1),0) AS SALDOINGRESO,*/   " & vbCrLf & _
                    "CASE MAX(CI.CODMONEDA) WHEN " & codMoneda & "   " & vbCrLf & _
                    "THEN    " & vbCrLf & _
                    "ISNULL(SUM(CFC.IMPORTE* CFC.COTIZACION1), 0) - " & vbCrLf & _
                    "(SELECT ISNULL(SUM(VUELTO * COTIZACION1),0) FROM CAJAINGRESOS CI2 WHERE NUMCAJA = CI.NUMCAJA " & condicionesFechaIng & " AND (SELECT COUNT(*) FROM CAJAFORMACOBRO cfc3 WHERE cfc3.CODINGRESO = CI2.CODINGRESO) > 0)   " & vbCrLf & _
                    "ELSE   " & vbCrLf & _
                    "ISNULL(SUM(CFC.IMPORTE * CI.COTIZACION1), 0) -  " & vbCrLf & _
                    "((SELECT ISNULL(SUM(VUELTO * COTIZACION1),0) FROM CAJAINGRESOS CI2 WHERE NUMCAJA = CI.NUMCAJA " & condicionesFechaIng & " AND (SELECT COUNT(*) FROM CAJAFORMACOBRO cfc3 WHERE cfc3.CODINGRESO = CI2.CODINGRESO) > 0)  )  " & vbCrLf & _
                    "                End " & vbCrLf & _
                    "AS SALDOINGRESO,   " & vbCrLf & _
                    "        'fecha suma ing detalle' AS FECHA,   " & vbCrLf & _
                    "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN,   " & vbCrLf & _
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, MAX(c.NUMCAJA) as NUMCAJA  " & vbCrLf & _
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf & _
                    " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = C.CODPLANCUENTA " & _
                    " LEFT OUTER JOIN CENTROCOSTO CC ON CC.CODCENTRO = C.CODCENTRO " & _
                    "INNER JOIN CAJAINGRESOS CI ON C.NUMCAJA = CI.NUMCAJA   " & vbCrLf & _
                    "INNER JOIN CAJAFORMACOBRO CFC ON CI.CODINGRESO = CFC.CODINGRESO  " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO   " & vbCrLf & _
                    "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA   " & vbCrLf & _
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR   " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CI.CODFORCOBRO = F.CODFORCOBRO   " & vbCrLf & _
                    "INNER JOIN TIPOCAJA CT ON CT.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf & _
                    "WHERE ((CI.IMPORTE IS NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO) > 0) OR (CI.IMPORTE IS NOT NULL AND (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = CI.CODINGRESO) > 0)) AND   " & vbCrLf & _
                    "                CI.CODEMPRESA = " & empCodigo & " " & vbCrLf & condicionesIngreso & " " & vbCrLf & _
                    condicionesCaja & " " & vbCrLf & _
                    "  " & vbCrLf & _
                    "GROUP BY CI.NUMCAJA   " & vbCrLf & _
                    "  " & vbCrLf & _
                    "                UNION ALL  " & vbCrLf & _
                    "SELECT 666 AS MOVIMIENTO,MAX(CT.CODTIPOCAJA) AS CODTIPOCAJA, MAX(RTRIM(CT.NUMTIPOCAJA)) + ' ' + MAX(RTRIM(CT.DESTIPOCAJA)) as DESTIPOCAJA, " & _
                    "/*ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1),0) AS SALDOINGRESO,*/  " & vbCrLf & _
                    " CASE MAX(CE.CODMONEDA) WHEN " & codMoneda & "  " & vbCrLf & _
                    " THEN ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1),0)  " & vbCrLf & _
                    " ELSE  " & vbCrLf & _
                    "                        ISNULL(SUM(CE.IMPORTE * CE.COTIZACION1), 0) " & vbCrLf & _
                    "                        End " & vbCrLf & _
                    " AS SALDOINGRESO,  " & vbCrLf & _
                    "                'fecha suma egreso' AS FECHA,  " & vbCrLf & _
                    "MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN,  " & vbCrLf & _
                    "MAX((RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))) AS CAJA, MAX(c.NUMCAJA) as NUMCAJA " & vbCrLf & _
                    "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf & _
                    " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = C.CODPLANCUENTA " & _
                    " LEFT OUTER JOIN CENTROCOSTO CC ON CC.CODCENTRO = C.CODCENTRO " & _
                    "INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA  " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO  " & vbCrLf & _
                    "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA  " & vbCrLf & _
                    "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR  " & vbCrLf & _
                    "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO  " & vbCrLf & _
                    "INNER JOIN TIPOCAJA CT ON CT.CODTIPOCAJA = C.CODTIPOCAJA " & vbCrLf & _
                    "WHERE /*CI.TIPOINGRESO = 1 */ " & vbCrLf & _
                    "CE.CODEMPRESA = " & empCodigo & "  " & vbCrLf & condicionesEgreso & " " & vbCrLf & _
                    condicionesCaja & " " & vbCrLf & _
                    "  " & vbCrLf & _
                    "GROUP BY CE.NUMCAJA  " & vbCrLf & _
                    "ORDER BY  DESTIPOCAJA,CAJA, MOVIMIENTO"
        Dim totImporte As Decimal
        ' Sum of the current caja's nonzero 123 rows, its income before the period; Numero1
        ' receives this minus totEgreso.
        Dim totIngreso As Decimal
        ' Sum of the current caja's nonzero 321 rows, its expenses before the period.
        Dim totEgreso As Decimal
        ' Sums of the current caja's 555 and 666 rows, income and expenses within the period;
        ' Numero2 receives their difference.
        Dim totIngresoPeriodo As Decimal
        Dim totEgresoPeriodo As Decimal
        ' Counts nonzero 123 rows of the current caja so that its two possible 123 rows (with and
        ' without CAJAFORMACOBRO lines) raise vContador only once; cuentaIng does the same for 555
        ' rows.
        Dim cuenta As Integer
        Dim cuentaIng As Integer
        Dim cuentaTot As Integer
        ' NUMCAJA of the previous row; 0 means none has been read yet, so the first row never
        ' triggers the per-caja write.
        Dim caja As Long
        ' The caja text and tipo caja of the previous row; a flush writes these values because it
        ' runs before they are replaced by the current row's.
        Dim detCaja As String
        Dim cod_tipocaja As Long
        Dim des_tipocaja As String
        Dim totSaldoAnterior As Decimal
        totSaldoAnterior = 0
        Dim totSaldoAnteriorIng As Decimal
        totSaldoAnteriorIng = 0
        ' Assigned only here, so it stays 0, and the no-movement fallbacks below write 0.
        Dim totSaldoAnteriorEgr As Decimal
        totSaldoAnteriorEgr = 0
        ' huboMovIng records a nonzero 123 or 321 row for the current caja and guards Numero1;
        ' huboMovEgr records a nonzero 555 or 666 row and guards Numero2.
        Dim huboMovIng As Boolean = False
        Dim huboMovEgr As Boolean = False
        ' After the loop this is True only if at least one row was read; it gates the write of the
        ' last caja.
        Dim existenDatos As Boolean = False


        Try
            ' Detalle and Cabecera must exist in ds after this read, since both are filled below.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 600000 allows close to seven days.
            cmd.CommandTimeout = 600000
            cmd.Parameters.Clear()
            ' If() turns a Nothing desdeFecha into an empty string, so the parameter always has a
            ' value; it fills FECHA on the prior rows and bounds the VUELTO subquery of the 123
            ' branch that has lines, and the loop never reads FECHA.
            cmd.Parameters.AddWithValue("@desdeFecha", If(desdeFecha, ""))
            dr = cmd.ExecuteReader()
            ' Counts nonzero movement groups of the current caja; after the loop it decides
            ' whether the last caja is written.
            vContador = 0
            totImporte = 0
            totIngreso = 0
            totEgreso = 0
            totIngresoPeriodo = 0
            totEgresoPeriodo = 0
            cuentaTot = 0
            cuenta = 0
            cuentaIng = 0
            caja = 0
            detCaja = ""
            cod_tipocaja = 0
            des_tipocaja = ""
            ' Rows arrive ordered by DESTIPOCAJA, CAJA and MOVIMIENTO, so a caja's rows come
            ' together; a change of NUMCAJA writes the previous caja's Detalle row before the
            ' current row is added in.
            While dr.Read

                ' Cleared at the start of each pass and set again at its end, so it is True after
                ' the loop only when at least one row was read.
                existenDatos = False

                If caja > 0 Then
                    If dr("NUMCAJA") <> caja Then

                        ' Example: a caja whose nonzero rows are 123 = 1000, 123 = 500, 321 = 300,
                        ' 555 = 200 and 666 = 50 gets Numero1 = 1500 - 300 = 1200 and Numero2 =
                        ' 200 - 50 = 150, with vContador at 4.
                        row = ds.Tables("Detalle").NewRow
                        row("Campo25") = des_tipocaja
                        row("Campo26") = cod_tipocaja
                        ' Together these three tests set Campo30 and Numero1 whenever either prior
                        ' total is nonzero; when both are zero, neither is set here.
                        If totIngreso <> 0 Then
                            row("Campo30") = detCaja
                            row("Numero1") = totIngreso - totEgreso
                        End If
                        If totEgreso <> 0 Then
                            row("Campo30") = detCaja
                            row("Numero1") = totIngreso - totEgreso

                        End If
                        If totIngreso <> 0 And totEgreso <> 0 Then
                            row("Campo30") = detCaja
                            row("Numero1") = totIngreso - totEgreso
                        End If

                        ' Together these three tests set Campo30 and Numero2 whenever either
                        ' period total is nonzero.
                        If totIngresoPeriodo <> 0 Then
                            row("Campo30") = detCaja
                            row("Numero2") = totIngresoPeriodo - totEgresoPeriodo
                        End If
                        If totEgresoPeriodo <> 0 Then
                            row("Campo30") = detCaja
                            row("Numero2") = totIngresoPeriodo - totEgresoPeriodo

                        End If
                        If totIngresoPeriodo <> 0 And totEgresoPeriodo <> 0 Then
                            row("Campo30") = detCaja
                            row("Numero2") = totIngresoPeriodo - totEgresoPeriodo
                        End If

                        ' With no nonzero 123 or 321 row, Numero1 takes totSaldoAnteriorEgr, which
                        ' is 0; the same holds for Numero2 without a 555 or 666 row. If nonzero
                        ' prior rows cancel so that both sums are exactly 0, neither branch runs
                        ' and Numero1 stays unset.
                        If Not huboMovIng Then
                            row("Numero1") = totSaldoAnteriorEgr
                        End If
                        If Not huboMovEgr Then
                            row("Numero2") = totSaldoAnteriorEgr
                        End If


                        ' A row is added on every caja change, even when all of that caja's rows
                        ' were zero; in that case Campo30 is empty and both numbers are 0.
                        ds.Tables("Detalle").Rows.Add(row)

                        ' Per-caja state restarts before the current row, which belongs to the new
                        ' caja, is added in.
                        totIngreso = 0
                        totEgreso = 0
                        totEgresoPeriodo = 0
                        totIngresoPeriodo = 0
                        vContador = 0
                        cuenta = 0
                        cuentaIng = 0
                        huboMovIng = False
                        huboMovEgr = False
                    End If
                End If

                ' Rows whose SALDOINGRESO is 0 add nothing and set no flag, though they still
                ' update caja below; each row matches at most one of the four MOVIMIENTO codes.
                If dr("SALDOINGRESO") <> 0 Then
                    If dr("MOVIMIENTO") = 123 Then
                        cuenta = cuenta + 1
                        If cuenta = 1 Then
                            vContador = vContador + 1
                        End If
                        totIngreso = totIngreso + dr("SALDOINGRESO")
                        huboMovIng = True
                    End If
                End If

                If dr("SALDOINGRESO") <> 0 Then
                    ' Expense rows from before the period also set huboMovIng, the flag that
                    ' guards the Numero1 fallback.
                    If dr("MOVIMIENTO") = 321 Then
                        vContador = vContador + 1
                        totEgreso = totEgreso + dr("SALDOINGRESO")
                        huboMovIng = True
                    End If
                End If

                If dr("SALDOINGRESO") <> 0 Then
                    ' Period income (555) and period expense (666) rows both set huboMovEgr, the
                    ' flag that guards the Numero2 fallback.
                    If dr("MOVIMIENTO") = 555 Then
                        cuentaIng = cuentaIng + 1
                        If cuentaIng = 1 Then
                            vContador = vContador + 1
                        End If
                        totIngresoPeriodo = totIngresoPeriodo + dr("SALDOINGRESO")
                        huboMovEgr = True
                    End If
                End If

                If dr("SALDOINGRESO") <> 0 Then
                    If dr("MOVIMIENTO") = 666 Then
                        vContador = vContador + 1
                        totEgresoPeriodo = totEgresoPeriodo + dr("SALDOINGRESO")
                        huboMovEgr = True
                    End If
                End If


                ' Stored after the totals, so the next row can detect a change of caja and the
                ' next flush writes this caja's type and text.
                caja = dr("NUMCAJA")
                detCaja = dr("CAJA")
                cod_tipocaja = dr("CODTIPOCAJA")
                des_tipocaja = dr("DESTIPOCAJA")

                existenDatos = True

            End While
            ' The last caja still has to be written after the loop, but only when a row was read
            ' and vContador shows a nonzero row since the last flush; the flushes inside the loop
            ' do not check vContador.
            If existenDatos = True Then
                If vContador > 0 Then
                    row = ds.Tables("Detalle").NewRow
                    row("Campo25") = des_tipocaja
                    row("Campo26") = cod_tipocaja
                    If totIngreso <> 0 Then
                        row("Campo30") = detCaja
                        row("Numero1") = totIngreso - totEgreso
                    End If
                    If totEgreso <> 0 Then
                        row("Campo30") = detCaja
                        row("Numero1") = totIngreso - totEgreso

                    End If
                    If totIngreso <> 0 And totEgreso <> 0 Then
                        row("Campo30") = detCaja
                        row("Numero1") = totIngreso - totEgreso
                    End If

                    If totIngresoPeriodo <> 0 Then
                        row("Campo30") = detCaja
                        row("Numero2") = totIngresoPeriodo - totEgresoPeriodo
                    End If
                    If totEgresoPeriodo <> 0 Then
                        row("Campo30") = detCaja
                        row("Numero2") = totIngresoPeriodo - totEgresoPeriodo

                    End If
                    If totIngresoPeriodo <> 0 And totEgresoPeriodo <> 0 Then
                        row("Campo30") = detCaja
                        row("Numero2") = totIngresoPeriodo - totEgresoPeriodo
                    End If

                    ' The same fallback as inside the loop: a missing prior or period movement
                    ' writes 0 to its column.
                    If Not huboMovIng Then
                        row("Numero1") = totSaldoAnteriorEgr
                    End If
                    If Not huboMovEgr Then
                        row("Numero2") = totSaldoAnteriorEgr
                    End If

                    ds.Tables("Detalle").Rows.Add(row)

                    totIngreso = 0
                    totEgreso = 0
                    totEgresoPeriodo = 0
                    totIngresoPeriodo = 0
                    vContador = 0
                    cuenta = 0
                    huboMovIng = False
                    huboMovEgr = False
                End If
            End If
            ' A header row with the filter ranges, currency name and cotizacion is added whether
            ' or not any caja row was written.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Campo10") = desdeSucursal
            row("Campo11") = hastaSucursal
            row("Campo12") = desdeCuenta
            row("Campo13") = hastaCuenta
            row("Campo14") = desdeCentro
            row("Campo15") = hastaCentro
            row("Campo7") = desdeTipoCaja
            row("Campo8") = hastaTipoCaja
            row("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Any error, from ReadXml, the query or a missing table, is shown in a message box and
            ' not rethrown; ds is returned with the rows added so far and, if the loop failed,
            ' without a header.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds

    End Function
    '###################################################################################
    '############# FIN LISTADO SALDO ANTERIOR A UNA FECHA ##############################
    '###################################################################################

#End Region

End Class
