Imports System.Data.SqlClient
Imports BD
Imports System.Math
Imports System.DateTime
Imports Funcion.Fechas
Imports Funcion.Numericos

Partial Public Class Informes


    ''' <summary>
    ''' Builds the data for a report of money collected per day, split into cash sales and credit
    ''' collections and, within those, by currency and payment form, and returns it in ds. One UNION
    ''' ALL query brings every kind of collection into a shared column layout ordered by date. A
    ''' single pass over the reader turns each row into a Detalle row that carries three running
    ''' totals, and a final Cabecera row echoes the filter arguments. The condition strings are
    ''' spliced verbatim into the SQL, so each must be empty or begin with AND and use only aliases
    ''' known where it lands.
    ''' </summary>
    Public Function InfResumenValoresFormaCobro(ByVal desdeFecha As String,
                                             ByVal hastaFecha As String,
                                             ByVal desdeCobrador As String,
                                             ByVal hastaCobrador As String,
                                             ByVal desdeMoneda As String,
                                             ByVal hastaMoneda As String,
                                             ByVal codMoneda As Integer,
                                             ByVal moneda As String,
                                             ByVal cotizacion As Decimal,
                                             ByVal condicionesContado As String,
                                             ByVal condicionesCredito As String,
                                             ByVal condicionesCobrador As String,
                                             ByVal formato As Byte) As DataSet

        ' Removes rows left in ds by any earlier call, so the Detalle and Cabecera tables filled
        ' below hold only this report.
        ds.Clear()

        ' Payment form code of the previous reader row, compared with the current one to restart
        ' totalFormaCobro; it is unset before the first row, which is why the comparison waits for
        ' posVector >= 1.
        Dim numForCobroAnterior As String
        ' Running sum of every row of the current date, written to Numero11; it restarts when the
        ' FECHA text differs from the previous row's.
        Dim totalForCobroPorFecha As Decimal
        ' Running sum of consecutive rows sharing a NUMFORCOBRO, written to Numero1; it restarts
        ' only when that code differs from the previous row's.
        Dim totalFormaCobro As Decimal
        ' Count of rows already processed; while it is 0 there is no previous row to compare, so
        ' the restart checks are skipped.
        Dim posVector As Integer
        ' Running sum over all rows of the report, never restarted inside the loop; written to
        ' Numero10 so each row shows the grand total so far.
        Dim totalPorFormaCobro As Decimal
        ' FECHA of the previous row; the query delivers FECHA as dd/mm/yyyy text (CONVERT style
        ' 103), which Visual Basic's late-bound conversion turns into a Date on assignment and on
        ' comparison.
        Dim fechaAnterior As Date
        ' Key FECHAORDEN|ORDEN|CODMONEDA of the last cash (EFE) row; a real key always contains
        ' two '|', so it never matches the initial value and the first cash row always counts its
        ' amount.
        Dim grupoEfectivo As String = ""

        Try
            Try

                ' The Detalle and Cabecera tables used below must exist in ds after this read; for
                ' a missing table Tables(...) returns Nothing and the first NewRow throws, which
                ' the outer Catch reports.
                ds.ReadXml(direccion)

                ' ORDEN 1 rows come from cash sales (CAJAINGRESOS with CAJAFORMACOBRO lines): EFE
                ' and the other forms sum line amounts per date, currency and form, EFE also
                ' carrying that day's VUELTO, while CHE sums the cheques. ORDEN 2 rows come from
                ' COBRANZAS, where IMPORTEFORMACOBRO is the day's total per form and currency;
                ' their detail is per banknote (EFE), per bank and cheque (CHE), per bank and
                ' deposit (DEP) or per DEFINIDOS entry (others). Cash-sale DEP lines match no
                ' branch. condicionesCobrador lands in subqueries that know only the aliases COB
                ' and CO.
                sql = " /*RESUMEN DE VALORES COBRO CONTADO*/ " & vbCrLf & _
                  " SELECT CONVERT(VARCHAR(10), MAX(CI.FECINGRESO), 103) AS FECHA, " & vbCrLf & _
                  " MAX(CI.FECINGRESO) AS FECHAORDEN, " & vbCrLf & _
                  " 1 AS ORDEN, " & vbCrLf & _
                  " MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
                  " MAX(CF.CODFORCOBRO) AS CODFORCOBRO, " & vbCrLf & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
                  " SUM(CF.IMPORTE) AS IMPORTEFORMACOBRO, " & vbCrLf & _
                  " '' AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE) AS TOTAL, " & vbCrLf & _
                  " (SELECT ISNULL(SUM(I.VUELTO), 0) " & vbCrLf & _
                  " FROM CAJAINGRESOS I INNER JOIN CAJA CA ON CA.NUMCAJA = I.NUMCAJA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = I.CODMONEDA " & vbCrLf & _
                  " WHERE I.FECINGRESO = CI.FECINGRESO " & vbCrLf & _
                  " AND I.CODMONEDA = CI.CODMONEDA " & vbCrLf & _
                  " AND I.CODEMPRESA = " & empCodigo & condicionesContado.Replace("CI.", "I.") & ") AS VUELTO, '' AS FECHAVENCIMIENTO " & vbCrLf & _
                  " FROM CAJAINGRESOS CI INNER JOIN CAJA CA ON CA.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf & _
                  " INNER JOIN CAJAFORMACOBRO CF ON CF.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = CF.CODMONEDA " & vbCrLf & _
                  " WHERE CI.CODEMPRESA = " & empCodigo & vbCrLf & _
                  " AND TC.NUMFORCOBRO = 'EFE' " & condicionesContado & vbCrLf & _
                  " GROUP BY CI.FECINGRESO, CI.CODMONEDA, CF.CODFORCOBRO " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT CONVERT(VARCHAR(10), MAX(CI.FECINGRESO), 103) AS FECHA, " & vbCrLf & _
                  " MAX(CI.FECINGRESO) AS FECHAORDEN, " & vbCrLf & _
                  " 1 AS ORDEN, " & vbCrLf & _
                  " MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
                  " MAX(CF.CODFORCOBRO) AS CODFORCOBRO, " & vbCrLf & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
                  " SUM(CF.IMPORTE) AS IMPORTEFORMACOBRO, " & vbCrLf & _
                  " MAX(RTRIM(B.DESBANCO)) AS NUMBILLETE, MAX(RTRIM(CH.NUMCHEQUE)) AS DESBILLETE, 1 AS CANTIDAD, SUM(CH.IMPORTE) AS IMPORTE, SUM(CH.IMPORTE) AS TOTAL, " & vbCrLf & _
                  " 0 AS VUELTO, CONVERT(VARCHAR(10), MAX(CH.FECHAVCTO), 103) AS FECHAVENCIMIENTO " & vbCrLf & _
                  " FROM CAJAINGRESOS CI INNER JOIN CAJA CA ON CA.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf & _
                  " INNER JOIN CAJAFORMACOBRO CF ON CF.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = CF.CODMONEDA " & vbCrLf & _
                  " INNER JOIN CAJACHEQUESRECIBIDOS CH ON CF.CODINGRESO = CH.CODINGRESO AND CH.CODFORMACOBRO = CF.CODFORMACOBRO " & vbCrLf & _
                  " INNER JOIN BANCO B ON B.CODBANCO = CH.CODBANCO " & vbCrLf & _
                  " WHERE CI.CODEMPRESA = " & empCodigo & vbCrLf & _
                  " AND TC.NUMFORCOBRO = 'CHE' " & condicionesContado & vbCrLf & _
                  " GROUP BY CI.FECINGRESO, CF.CODMONEDA, CF.CODFORCOBRO " & vbCrLf & _
                  "UNION ALL " & vbCrLf & _
                  " SELECT CONVERT(VARCHAR(10), MAX(CI.FECINGRESO), 103) AS FECHA, " & vbCrLf & _
                  " MAX(CI.FECINGRESO) AS FECHAORDEN, " & vbCrLf & _
                  " 1 AS ORDEN, " & vbCrLf & _
                  " MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
                  " MAX(CF.CODFORCOBRO) AS CODFORCOBRO, " & vbCrLf & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
                  " SUM(CF.IMPORTE) AS IMPORTEFORMACOBRO, " & vbCrLf & _
                  " '' AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE) AS TOTAL, " & vbCrLf & _
                  " (SELECT ISNULL(SUM(I.VUELTO), 0) " & vbCrLf & _
                  " FROM CAJAINGRESOS I INNER JOIN CAJA CA ON CA.NUMCAJA = I.NUMCAJA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = I.CODMONEDA " & vbCrLf & _
                  " WHERE I.FECINGRESO = CI.FECINGRESO " & vbCrLf & _
                  " AND I.CODMONEDA = CI.CODMONEDA " & vbCrLf & _
                  " AND I.CODEMPRESA = " & empCodigo & condicionesContado.Replace("CI.", "I.") & ") AS VUELTO, '' AS FECHAVENCIMIENTO " & vbCrLf & _
                  " FROM CAJAINGRESOS CI INNER JOIN CAJA CA ON CA.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf & _
                  " INNER JOIN CAJAFORMACOBRO CF ON CF.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = CF.CODMONEDA " & vbCrLf & _
                  " WHERE CI.CODEMPRESA = " & empCodigo & vbCrLf & _
                  " AND TC.NUMFORCOBRO NOT IN('EFE','CHE' , 'DEP' ) " & condicionesContado & vbCrLf & _
                  " GROUP BY CI.FECINGRESO, CI.CODMONEDA, CF.CODFORCOBRO " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*RESUMEN DE VALORES COBRO CREDITO*/ " & vbCrLf & _
                  " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, " & vbCrLf & _
                  " MAX(C.FECHACOBRO) AS FECHAORDEN, " & vbCrLf & _
                  " 2 AS ORDEN, " & vbCrLf & _
                  " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
                  " MAX(C.CODFORCOBRO) AS CODFORCOBRO, " & vbCrLf & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
                  " (SELECT SUM(COB.IMPORTECOBRO) " & vbCrLf & _
                  " FROM COBRANZAS COB INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = COB.CODCOBRADOR " & vbCrLf & _
                  " WHERE COB.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " AND COB.FECHACOBRO = C.FECHACOBRO " & vbCrLf & _
                  " AND COB.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " AND COB.CODEMPRESA = " & empCodigo & condicionesCobrador & ") AS IMPORTEFORMACOBRO, " & vbCrLf & _
                  " ISNULL(MAX(RTRIM(B.NUMBILLETE)), '') AS NUMBILLETE, ISNULL(MAX(RTRIM(B.DESBILLETE)), '') AS DESBILLETE, ISNULL(MAX(DBDD.CANTIDAD), 0) AS CANTIDAD, ISNULL(MAX(DBDD.IMPORTE), 0) AS IMPORTE, ISNULL(MAX(DBDD.CANTIDAD * DBDD.IMPORTE), 0) AS TOTAL, " & vbCrLf & _
                  " 0 AS VUELTO, '' AS FECHAVENCIMIENTO " & vbCrLf & _
                  " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & vbCrLf & _
                  " LEFT OUTER JOIN DESGLOSEBILLETE DB ON DB.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
                  " AND DB.MON_CODMONEDA = C.MON_CODMONEDA " & vbCrLf & _
                  " AND DB.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " LEFT OUTER JOIN DESGLOSEBILLETEDETALLE DBD ON DBD.CODDESGLOSE = DB.CODDESGLOSE " & vbCrLf & _
                  " LEFT OUTER JOIN DESGLOSEBILLETEDET DBDD ON DBDD.CODDESGLOSE = DBD.CODDESGLOSE " & vbCrLf & _
                  " AND DBDD.CODMONEDA = DBD.CODMONEDA " & vbCrLf & _
                  " LEFT OUTER JOIN BILLETES B ON B.CODBILLETE = DBDD.CODBILLETE " & vbCrLf & _
                  " WHERE C.CODEMPRESA = " & empCodigo & vbCrLf & _
                  " AND TC.NUMFORCOBRO = 'EFE' " & condicionesCredito & vbCrLf & _
                  " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, DBDD.CODBILLETE " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, " & vbCrLf & _
                  " MAX(C.FECHACOBRO) AS FECHAORDEN, " & vbCrLf & _
                  " 2 AS ORDEN, " & vbCrLf & _
                  " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
                  " MAX(C.CODFORCOBRO) AS CODFORCOBRO, " & vbCrLf & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
                  " (SELECT SUM(COB.IMPORTECOBRO) " & vbCrLf & _
                  " FROM COBRANZAS COB INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = COB.CODCOBRADOR " & vbCrLf & _
                  " WHERE COB.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " AND COB.FECHACOBRO = C.FECHACOBRO " & vbCrLf & _
                  " AND COB.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " AND COB.CODEMPRESA = " & empCodigo & condicionesCobrador & ") AS IMPORTEFORMACOBRO, " & vbCrLf & _
                  " MAX(RTRIM(B.DESBANCO)) AS NUMBILLETE, MAX(RTRIM(CH.NUMCHEQUE)) AS DESBILLETE, 1 AS CANTIDAD, SUM(CH.IMPORTE) AS IMPORTE, SUM(CH.IMPORTE) AS TOTAL, " & vbCrLf & _
                  " 0 AS VUELTO, CONVERT(VARCHAR(10), MAX(CH.FECHAVCTO), 103) AS FECHAVENCIMIENTO " & vbCrLf & _
                  " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & vbCrLf & _
                  " INNER JOIN CHEQUERECIBIDO CH ON CH.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
                  " AND CH.COB_CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " AND CH.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN BANCO B ON B.CODBANCO = CH.CODBANCO " & vbCrLf & _
                  " WHERE C.CODEMPRESA = " & empCodigo & vbCrLf & _
                  " AND TC.NUMFORCOBRO = 'CHE' " & condicionesCredito & vbCrLf & _
                  " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, CH.CODBANCO, CH.NUMCHEQUE " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, " & _
                  " MAX(C.FECHACOBRO) AS FECHAORDEN, " & _
                  " 2 AS ORDEN, " & _
                  " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                  " MAX(C.CODFORCOBRO) AS CODFORCOBRO, " & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & _
                  " (SELECT SUM(COB.IMPORTECOBRO) " & vbCrLf & _
                  " FROM COBRANZAS COB " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = COB.CODCOBRADOR " & vbCrLf & _
                  " WHERE COB.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " AND COB.FECHACOBRO = C.FECHACOBRO " & _
                  " AND COB.CODMONEDA = C.CODMONEDA " & _
                  " AND COB.CODEMPRESA = @empCodigo" & condicionesCobrador & ") AS IMPORTEFORMACOBRO, " & _
                  " MAX(RTRIM(B.DESBANCO)) AS NUMBILLETE, MAX(RTRIM(CH.NUMDEPOSITO)) AS DESBILLETE, 1 AS CANTIDAD, SUM(CH.IMPORTE) AS IMPORTE, SUM(CH.IMPORTE) AS TOTAL, " & _
                  " 0 AS VUELTO, CONVERT(VARCHAR(10), MAX(CH.FECHAEMISION), 103) AS FECHAVENCIMIENTO " & vbCrLf & _
                  " FROM COBRANZAS C " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & vbCrLf & _
                  " INNER JOIN DEPOSITORECIBIDO CH ON CH.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
                  " AND CH.COB_CODMONEDA = C.CODMONEDA " & _
                  " AND CH.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN BANCO B ON B.CODBANCO = CH.CODBANCO " & vbCrLf & _
                  " WHERE C.CODEMPRESA = " & empCodigo & vbCrLf & _
                  " AND TC.NUMFORCOBRO = 'DEP' " & condicionesCredito & vbCrLf & _
                  " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, CH.CODBANCO, CH.NUMDEPOSITO " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, " & vbCrLf & _
                  " MAX(C.FECHACOBRO) AS FECHAORDEN, " & vbCrLf & _
                  " 2 AS ORDEN, " & vbCrLf & _
                  " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
                  " MAX(C.CODFORCOBRO) AS CODFORCOBRO, " & vbCrLf & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
                  " (SELECT SUM(COB.IMPORTECOBRO) " & vbCrLf & _
                  " FROM COBRANZAS COB " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = COB.CODCOBRADOR " & vbCrLf & _
                  " WHERE COB.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " AND COB.FECHACOBRO = C.FECHACOBRO " & vbCrLf & _
                  " AND COB.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " AND COB.CODEMPRESA = " & empCodigo & condicionesCobrador & ") AS IMPORTEFORMACOBRO, " & vbCrLf & _
                  " ISNULL(MAX(RTRIM(D.DESDEFINIDO)), '') AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, ISNULL(SUM(D.IMPORTE), 0) AS IMPORTE, ISNULL(SUM(D.IMPORTE), 0) AS TOTAL, " & vbCrLf & _
                  " 0 AS VUELTO, '' AS FECHAVENCIMIENTO " & vbCrLf & _
                  " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & vbCrLf & _
                  " LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
                  " AND D.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                  " AND D.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                  " WHERE C.CODEMPRESA = " & empCodigo & vbCrLf & _
                  " AND TC.NUMFORCOBRO NOT IN ('EFE', 'CHE', 'DEP' ) " & condicionesCredito & vbCrLf & _
                  " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, CODDEFINIDO " & vbCrLf & _
                  " ORDER BY FECHAORDEN, ORDEN, NUMMONEDA, NUMFORCOBRO, NUMBILLETE, " & _
                  " IMPORTE DESC "

                ' In the VUELTO subqueries condicionesContado is reused with every 'CI.' rewritten
                ' to 'I.', the CAJAINGRESOS alias there, so that string may only refer to columns
                ' reachable through I, CA, CO and M.
                ser.Abrir(sqlc)
                cmd.Connection = sqlc
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                ' Only the subquery of the DEP credit branch refers to @empCodigo; every other
                ' branch embeds empCodigo as literal text.
                cmd.Parameters.AddWithValue("@empCodigo", empCodigo)

                ' posVector = 0 marks that no previous row exists, so the first row cannot trigger
                ' a restart.
                totalFormaCobro = 0
                totalForCobroPorFecha = 0
                posVector = 0
                totalPorFormaCobro = 0
                ' CommandTimeout is in seconds, so 300000 allows about 83 hours before the command
                ' is abandoned.
                cmd.CommandTimeout = 300000
                dr = cmd.ExecuteReader
                Try
                    ' One Detalle row is added per reader row, in the query's order of date,
                    ' origin (ORDEN), currency, form, NUMBILLETE and descending IMPORTE; the
                    ' running totals depend on that order.
                    While dr.Read
                        row = ds.Tables("Detalle").NewRow


                        ' The form and date totals are restarted before this row's amount is
                        ' added, so that amount opens the new sum.
                        If posVector >= 1 Then
                            If numForCobroAnterior <> dr("NUMFORCOBRO") Then
                                totalFormaCobro = 0
                            End If
                            If fechaAnterior <> dr("FECHA") Then
                                totalForCobroPorFecha = 0
                            End If
                        End If
                        row("Campo1") = dr("FECHA")
                        ' ORDEN 1 marks rows from the cash-sale branches; every other value comes
                        ' from the COBRANZAS branches, which the query tags 2.
                        If dr("ORDEN") = 1 Then
                            row("Campo2") = "COBRO DE FACTURAS CONTADO"
                        Else
                            row("Campo2") = "COBRO DE FACTURAS CRÉDITO"
                        End If
                        row("Campo3") = dr("DESMONEDA")
                        row("Campo4") = dr("NUMFORCOBRO") & " - " & dr("DESFORCOBRO")
                        ' Detail text: bank name and cheque or deposit number for CHE and DEP,
                        ' banknote code and description for credit EFE, the DEFINIDOS description
                        ' for other credit forms, and empty text for cash-sale EFE and other
                        ' forms.
                        row("Campo5") = dr("NUMBILLETE")
                        row("Campo6") = dr("DESBILLETE")
                        ' Holds the cheque due date for CHE, the deposit issue date for credit
                        ' DEP, and empty text for every other branch.
                        row("Campo10") = dr("FECHAVENCIMIENTO")

                        ' Cash rows take their amount from IMPORTEFORMACOBRO less VUELTO, counted
                        ' once per date, origin and currency; other forms add each row's own
                        ' IMPORTE.
                        If dr("NUMFORCOBRO") = "EFE" Then
                            ' A credit collection comes as one row per banknote: the day's amount counts once.
                            If grupoEfectivo <> dr("FECHAORDEN") & "|" & dr("ORDEN") & "|" & dr("CODMONEDA") Then
                                ' For a credit day whose cash total is 500, paid as 3 notes of 100
                                ' and 4 of 50, the first of the two rows adds 500 to all three
                                ' totals and the second adds nothing, while Numero3 and Numero4
                                ' show 100 and 300, then 50 and 200. A cash-sale row with 1000
                                ' collected and 50 change adds 950.
                                totalFormaCobro = totalFormaCobro + (dr("IMPORTEFORMACOBRO") - dr("VUELTO"))
                                totalForCobroPorFecha = totalForCobroPorFecha + (dr("IMPORTEFORMACOBRO") - dr("VUELTO"))
                                totalPorFormaCobro = totalPorFormaCobro + (dr("IMPORTEFORMACOBRO") - dr("VUELTO"))
                            End If
                            ' The key is stored after the test on every cash row, so later rows of
                            ' the same group are recognised; a non-cash row in between leaves it
                            ' unchanged.
                            grupoEfectivo = dr("FECHAORDEN") & "|" & dr("ORDEN") & "|" & dr("CODMONEDA")
                            row("Numero1") = totalFormaCobro
                            row("Numero2") = dr("CANTIDAD")
                            ' For cash-sale rows IMPORTE and TOTAL equal the summed lines, so
                            ' subtracting VUELTO gives the net; credit cash rows have VUELTO 0 and
                            ' show the banknote value and CANTIDAD times that value.
                            row("Numero3") = dr("IMPORTE") - dr("VUELTO")
                            row("Numero4") = dr("TOTAL") - dr("VUELTO")
                        Else
                            ' Cash-sale CHE rows already sum the day's cheques, while credit CHE
                            ' and DEP rows come one per bank and number, and other credit forms
                            ' come one per DEFINIDOS entry, which yields 0 when none matches.
                            totalFormaCobro = totalFormaCobro + dr("IMPORTE")
                            totalForCobroPorFecha = totalForCobroPorFecha + dr("IMPORTE")
                            totalPorFormaCobro = totalPorFormaCobro + dr("IMPORTE")
                            row("Numero1") = totalFormaCobro
                            row("Numero2") = dr("CANTIDAD")
                            row("Numero3") = dr("IMPORTE")
                            row("Numero4") = dr("TOTAL")
                        End If
                        ' Both columns take the totals after this row's amount, so the last row of
                        ' a date shows that date's full sum in Numero11.
                        row("Numero10") = totalPorFormaCobro
                        row("Numero11") = totalForCobroPorFecha
                        ' Saved after the row is built, for the restart checks on the next row.
                        numForCobroAnterior = dr("NUMFORCOBRO")
                        fechaAnterior = dr("FECHA")
                        posVector = posVector + 1
                        ds.Tables("Detalle").Rows.Add(row)
                    End While
                    ' A single header row echoes the filter ranges and currency name; it is added
                    ' even when the query returned no rows.
                    row = ds.Tables("Cabecera").NewRow()
                    row("Campo1") = empDescripcion
                    row("Campo2") = desdeFecha
                    row("Campo3") = hastaFecha
                    row("Campo6") = desdeCobrador
                    row("Campo7") = hastaCobrador
                    row("Campo10") = desdeMoneda
                    row("Campo11") = hastaMoneda
                    row("Campo12") = moneda
                    row("Numero1") = formato
                    ds.Tables("Cabecera").Rows.Add(row)
                Catch ex As SqlException
                    ' Database errors are shown in a message box and not rethrown; ds still comes
                    ' back with the rows added before the failure and without a header row.
                    MsgBox(ex.ToString())
                Finally
                    ser.Cerrar(sqlc)
                End Try
            Catch ex As Exception
                ' Any other error, including one from ReadXml or a missing table, is also only
                ' shown, and the caller receives ds as it stands.
                MsgBox(ex.ToString())
            Finally
                ser.Cerrar(sqlc)
            End Try

        Finally

        End Try

        Return ds
    End Function

End Class
