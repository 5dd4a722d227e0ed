Imports BD.Funcion
Imports System.Data.SqlClient

Partial Public Class Informes

#Region "Resumen de Valores Ingresos"
    ''' <summary>
    ''' Builds the value summary from one query that unions five branches. Cash and cheque income
    ''' from contado invoices have ORDEN 1, and cash, cheque and every other payment type from
    ''' credit collections have ORDEN 2. Each result row becomes one Detalle row, followed by one
    ''' Cabecera row with the filter ranges. Each condition string is appended verbatim to its
    ''' branches, so it must be empty or begin with " AND".
    ''' </summary>
    Function InfResumenValores(desdeFecha As String, hastaFecha As String,
                                            desdeCobrador As String, hastaCobrador As String,
                                            desdeMoneda As String, hastaMoneda As String, codMoneda As Integer, moneda As String, cotizacion As Decimal,
                                            condicionesContado As String, condicionesCredito As String, condicionesCobrador As String, formato As Byte) As DataSet
        ds.Clear()
        Try
            ' The read must yield the Detalle and Cabecera tables filled below.
            ds.ReadXml(direccion)

            'Contado: Efectivo, Cheque
            sql = " /*RESUMEN DE VALORES COBRO CONTADO*/ "
            ' The date string is built from MAX so it matches FECHAORDEN, which the final ORDER BY
            ' uses.
            sql += " SELECT CONVERT(VARCHAR(10), MAX(CI.FECINGRESO), 103) AS FECHA, "
            sql += " MAX(CI.FECINGRESO) AS FECHAORDEN, "
            ' ORDEN marks the branch kind: 1 for contado income from CAJAINGRESOS and 2 for credit
            ' collections from COBRANZAS. It selects the Campo2 label and puts contado before
            ' credit on each day.
            sql += " 1 AS ORDEN, "
            sql += " MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, "
            sql += " MAX(CF.CODFORCOBRO) AS CODFORCOBRO, "
            sql += " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, "
            sql += " SUM(CF.IMPORTE) AS IMPORTEFORMACOBRO, "
            ' Contado rows have no breakdown, so the bill columns are blank, CANTIDAD is 1, and
            ' IMPORTE and TOTAL repeat the summed amount. Every branch must list the same columns
            ' in the same order for UNION ALL to work.
            sql += " '' AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE) AS TOTAL, "
            ' Change returned is summed per income date and currency over the matching income
            ' records, with 0 when there is none. Only this cash branch carries it; the others
            ' select 0.
            sql += " (SELECT ISNULL(SUM(I.VUELTO), 0) "
            sql += " FROM CAJAINGRESOS I INNER JOIN CAJA CA ON CA.NUMCAJA = I.NUMCAJA "
            sql += " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR "
            sql += " INNER JOIN MONEDA M ON M.CODMONEDA = I.CODMONEDA "
            sql += " WHERE I.FECINGRESO = CI.FECINGRESO "
            sql += " AND I.CODMONEDA = CI.CODMONEDA "
            ' Replace rewrites every "CI." in the contado conditions to "I." so they address the
            ' subquery's income table. Any other text containing "CI." is rewritten too.
            sql += " AND I.CODEMPRESA = " & empCodigo & condicionesContado.Replace("CI.", "I.") & ") AS VUELTO "
            sql += " FROM CAJAINGRESOS CI INNER JOIN CAJA CA ON CA.NUMCAJA = CI.NUMCAJA "
            sql += " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR "
            sql += " INNER JOIN CAJAFORMACOBRO CF ON CF.CODINGRESO = CI.CODINGRESO "
            sql += " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CF.CODFORCOBRO "
            sql += " INNER JOIN MONEDA M ON M.CODMONEDA = CF.CODMONEDA "
            ' Cash contado income is grouped per date, currency and payment type, summing the
            ' CAJAFORMACOBRO amounts.
            sql += " WHERE CI.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'EFE' " & condicionesContado
            sql += " GROUP BY CI.FECINGRESO, CI.CODMONEDA, CF.CODFORCOBRO "
            sql += " UNION ALL "
            sql += " SELECT CONVERT(VARCHAR(10), MAX(CI.FECINGRESO), 103) AS FECHA, "
            sql += " MAX(CI.FECINGRESO) AS FECHAORDEN, "
            sql += " 1 AS ORDEN, "
            sql += " MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, "
            sql += " MAX(CF.CODFORCOBRO) AS CODFORCOBRO, "
            sql += " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, "
            sql += " SUM(CF.IMPORTE) AS IMPORTEFORMACOBRO, "
            sql += " '' AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE) AS TOTAL, "
            ' Cheques carry no change, so VUELTO is 0 and the loop subtracts nothing.
            sql += " 0 AS VUELTO "
            sql += " FROM CAJAINGRESOS CI INNER JOIN CAJA CA ON CA.NUMCAJA = CI.NUMCAJA "
            sql += " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR "
            sql += " INNER JOIN CAJAFORMACOBRO CF ON CF.CODINGRESO = CI.CODINGRESO "
            sql += " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CF.CODFORCOBRO "
            sql += " INNER JOIN MONEDA M ON M.CODMONEDA = CF.CODMONEDA "
            ' Same shape as the cash branch, restricted to payment code 'CHE'.
            sql += " WHERE CI.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'CHE' " & condicionesContado
            sql += " GROUP BY CI.FECINGRESO, CF.CODMONEDA, CF.CODFORCOBRO "

            'Credito: Efectivo, Cheque
            sql += " UNION ALL "
            ' Credit branches read COBRANZAS, and each row may stand for a bill denomination, a
            ' cheque or a defined value rather than the whole payment type.
            sql += " /*RESUMEN DE VALORES COBRO CREDITO*/ "
            sql += " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, "
            sql += " MAX(C.FECHACOBRO) AS FECHAORDEN, "
            sql += " 2 AS ORDEN, "
            sql += " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, "
            sql += " MAX(C.CODFORCOBRO) AS CODFORCOBRO, "
            sql += " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, "
            ' IMPORTEFORMACOBRO totals IMPORTECOBRO for the same payment type, date and currency
            ' under condicionesCobrador. The same total therefore repeats on every breakdown row
            ' of that group.
            sql += " (SELECT SUM(COB.IMPORTECOBRO) "
            sql += " FROM COBRANZAS COB INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = COB.CODCOBRADOR "
            sql += " WHERE COB.CODFORCOBRO = C.CODFORCOBRO "
            sql += " AND COB.FECHACOBRO = C.FECHACOBRO "
            sql += " AND COB.CODMONEDA = C.CODMONEDA "
            sql += " AND COB.CODEMPRESA = " & empCodigo & condicionesCobrador & ") AS IMPORTEFORMACOBRO, "
            ' Each row covers one bill code: CANTIDAD and IMPORTE are the count and face value,
            ' and TOTAL is their product. For example, 3 bills of 100 give 3, 100 and 300. A
            ' collection with no breakdown keeps one row with empty names and zeros.
            sql += " ISNULL(MAX(RTRIM(B.NUMBILLETE)), '') AS NUMBILLETE, ISNULL(MAX(RTRIM(B.DESBILLETE)), '') AS DESBILLETE, ISNULL(MAX(DBDD.CANTIDAD), 0) AS CANTIDAD, ISNULL(MAX(DBDD.IMPORTE), 0) AS IMPORTE, ISNULL(MAX(DBDD.CANTIDAD * DBDD.IMPORTE), 0) AS TOTAL, "
            sql += " 0 AS VUELTO "
            sql += " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO "
            sql += " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA "
            sql += " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR "
            ' The left joins keep cash collections that have no bill breakdown.
            sql += " LEFT OUTER JOIN DESGLOSEBILLETE DB ON DB.CODCOBRANZA = C.CODCOBRANZA "
            sql += " AND DB.MON_CODMONEDA = C.MON_CODMONEDA "
            sql += " AND DB.CODFORCOBRO = C.CODFORCOBRO "
            sql += " LEFT OUTER JOIN DESGLOSEBILLETEDETALLE DBD ON DBD.CODDESGLOSE = DB.CODDESGLOSE "
            sql += " LEFT OUTER JOIN DESGLOSEBILLETEDET DBDD ON DBDD.CODDESGLOSE = DBD.CODDESGLOSE "
            sql += " AND DBDD.CODMONEDA = DBD.CODMONEDA "
            sql += " LEFT OUTER JOIN BILLETES B ON B.CODBILLETE = DBDD.CODBILLETE "
            sql += " WHERE C.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'EFE' " & condicionesCredito
            ' DBDD.CODBILLETE splits the group per denomination. When no breakdown exists it is
            ' NULL, and the whole date, currency and payment type form one group.
            sql += " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, DBDD.CODBILLETE "
            sql += " UNION ALL "
            sql += " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, "
            sql += " MAX(C.FECHACOBRO) AS FECHAORDEN, "
            sql += " 2 AS ORDEN, "
            sql += " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, "
            sql += " MAX(C.CODFORCOBRO) AS CODFORCOBRO, "
            sql += " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, "
            sql += " (SELECT SUM(COB.IMPORTECOBRO) "
            sql += " FROM COBRANZAS COB INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = COB.CODCOBRADOR "
            sql += " WHERE COB.CODFORCOBRO = C.CODFORCOBRO "
            sql += " AND COB.FECHACOBRO = C.FECHACOBRO "
            sql += " AND COB.CODMONEDA = C.CODMONEDA "
            sql += " AND COB.CODEMPRESA = " & empCodigo & condicionesCobrador & ") AS IMPORTEFORMACOBRO, "
            ' The bank description and cheque number go into the NUMBILLETE and DESBILLETE columns
            ' so cheque rows fit the shared column layout.
            sql += " MAX(RTRIM(B.DESBANCO)) AS NUMBILLETE, MAX(RTRIM(CH.NUMCHEQUE)) AS DESBILLETE, 1 AS CANTIDAD, SUM(CH.IMPORTE) AS IMPORTE, SUM(CH.IMPORTE) AS TOTAL, "
            sql += " 0 AS VUELTO "
            sql += " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO "
            sql += " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA "
            sql += " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR "
            ' Because these are inner joins, a credit cheque collection without a CHEQUERECIBIDO
            ' row, or without a matching bank, produces no row.
            sql += " INNER JOIN CHEQUERECIBIDO CH ON CH.CODCOBRANZA = C.CODCOBRANZA "
            sql += " AND CH.COB_CODMONEDA = C.CODMONEDA "
            sql += " AND CH.CODFORCOBRO = C.CODFORCOBRO "
            sql += " INNER JOIN BANCO B ON B.CODBANCO = CH.CODBANCO "
            sql += " WHERE C.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'CHE' " & condicionesCredito
            ' Yields one row per bank and cheque number within each date, currency and payment
            ' type.
            sql += " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, CH.CODBANCO, CH.NUMCHEQUE "

            'Credito: Otros Valores
            sql += " UNION ALL "
            sql += " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, "
            sql += " MAX(C.FECHACOBRO) AS FECHAORDEN, "
            sql += " 2 AS ORDEN, "
            sql += " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, "
            sql += " MAX(C.CODFORCOBRO) AS CODFORCOBRO, "
            sql += " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, "
            sql += " (SELECT SUM(COB.IMPORTECOBRO) "
            sql += " FROM COBRANZAS COB "
            sql += " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = COB.CODCOBRADOR "
            sql += " WHERE COB.CODFORCOBRO = C.CODFORCOBRO "
            sql += " AND COB.FECHACOBRO = C.FECHACOBRO "
            sql += " AND COB.CODMONEDA = C.CODMONEDA "
            sql += " AND COB.CODEMPRESA = " & empCodigo & condicionesCobrador & ") AS IMPORTEFORMACOBRO, "
            ' The defined value's description takes the NUMBILLETE slot. With no matching
            ' DEFINIDOS row, the amounts become 0.
            sql += " ISNULL(MAX(RTRIM(D.DESDEFINIDO)), '') AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, ISNULL(SUM(D.IMPORTE), 0) AS IMPORTE, ISNULL(SUM(D.IMPORTE), 0) AS TOTAL, "
            sql += " 0 AS VUELTO "
            sql += " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO "
            sql += " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA "
            sql += " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR "
            sql += " LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA "
            sql += " AND D.CODMONEDA = C.CODMONEDA "
            sql += " AND D.CODFORCOBRO = C.CODFORCOBRO "
            ' Every payment code other than 'EFE' and 'CHE' lands in this branch.
            sql += " WHERE C.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO NOT IN ('EFE', 'CHE') " & condicionesCredito
            ' CODDEFINIDO splits the group per defined value.
            sql += " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, CODDEFINIDO "
            ' This ORDER BY sorts the whole union: by date, then contado before credit, then
            ' currency and payment code, with larger amounts first.
            sql += " ORDER BY FECHAORDEN, ORDEN, NUMMONEDA, NUMFORCOBRO, IMPORTE DESC "
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Try
                While dr.Read
                    row = ds.Tables("Detalle").NewRow
                    row.Item("Campo1") = dr("FECHA")
                    ' ORDEN 1 is labelled as contado invoice collection, and anything else as
                    ' credit.
                    If dr("ORDEN") = 1 Then
                        row.Item("Campo2") = "COBRO DE FACTURAS CONTADO"
                    Else
                        row.Item("Campo2") = "COBRO DE FACTURAS CRÉDITO"
                    End If
                    row.Item("Campo3") = dr("DESMONEDA")
                    ' The payment type is shown as its code and description joined by " - ".
                    row.Item("Campo4") = dr("NUMFORCOBRO") & " - " & dr("DESFORCOBRO")
                    row.Item("Campo5") = dr("NUMBILLETE")
                    row.Item("Campo6") = dr("DESBILLETE")
                    ' The change is subtracted from the group amount, the unit amount and the
                    ' total alike. For example, 1000 in cash with 150 change yields 850 in all
                    ' three. Only contado cash rows have a non-zero VUELTO.
                    row.Item("Numero1") = dr("IMPORTEFORMACOBRO") - dr("VUELTO")
                    row.Item("Numero2") = dr("CANTIDAD")
                    row.Item("Numero3") = dr("IMPORTE") - dr("VUELTO")
                    row.Item("Numero4") = dr("TOTAL") - dr("VUELTO")

                    ds.Tables("Detalle").Rows.Add(row)
                End While
                ' This header leaves the account and client fields (Campo4, Campo5, Campo8 and
                ' Campo9) unset, since the method takes no such ranges.
                row = ds.Tables("Cabecera").NewRow
                row.Item("Campo1") = empDescripcion
                row.Item("Campo2") = desdeFecha
                row.Item("Campo3") = hastaFecha
                row.Item("Campo6") = desdeCobrador
                row.Item("Campo7") = hastaCobrador
                row.Item("Campo10") = desdeMoneda
                row.Item("Campo11") = hastaMoneda
                row.Item("Campo12") = moneda
                row.Item("Numero1") = formato
                ds.Tables("Cabecera").Rows.Add(row)
            Catch ex As SqlException
                ' SQL errors raised while reading are shown in a box, the connection is closed,
                ' and the possibly partial ds is still returned.
                MsgBox(ex.ToString)
            Finally
                ser.Cerrar(sqlc)
            End Try

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' Closing here too covers failures that happen before the reader is opened.
            ser.Cerrar(sqlc)
        End Try
        ' The returned ds is the shared instance that the next report call clears.
        Return ds
    End Function
#End Region
End Class
