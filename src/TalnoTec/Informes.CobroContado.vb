Imports System.Data.SqlClient


Partial Public Class Informes
    ''' <summary>
    ''' Builds the cash-collection listing by payment method. Each payment line of an income becomes
    ''' a Detalle row, and each income that gave change adds one negative EFE row. Amounts appear
    ''' both in their own currency and converted to the report currency, and one Cabecera row holds
    ''' the filters. The condiciones text is appended after the company filter in both halves of the
    ''' UNION. It must therefore start with AND and use only aliases both halves share: CI, C, CB
    ''' and M.
    ''' </summary>
    Public Function infResumenCobroContado(ByVal desdeCaja As String, _
                                           ByVal hastaCaja As String, _
                                           ByVal desdeFecha As String, _
                                           ByVal hastaFecha As String, _
                                           ByVal codMoneda As Long, _
                                           ByVal moneda As String, _
                                           ByVal cotizacion As String, _
                                           ByVal canDecimales As Integer, _
                                           ByVal condiciones As String, _
                                           ByVal resumen As Byte) As DataSet
        ds.Clear()
        ' The second SELECT turns the change handed back (VUELTO) into a negative cash line, so
        ' per-box totals net it out. For example, a 100000 payment with 20000 change yields rows
        ' of 100000 and -20000. Card payments with no CAJATARJETAS data get '---' and 'SIN DATOS'
        ' instead of empty text, so they still count as card rows in the loop below.
        ' IMPORTEINFORME is the amount times its own stored COTIZACION1.
        sql = " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " CI.FECINGRESO AS FECINGRESO, " & _
              " RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & _
              " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " CF.IMPORTE, (CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, " & _
              " ISNULL(RTRIM(T.NUMTIPOTARJE), (CASE WHEN TF.NUMFORCOBRO = 'TAR' THEN '---' ELSE '' END)) AS NUMTARJETA," & _
              " ISNULL(RTRIM(DESTARJETA), (CASE WHEN NUMFORCOBRO = 'TAR' THEN 'SIN DATOS' ELSE '' END)) AS TARJETA " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & _
              " INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " & _
              " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & _
              " LEFT OUTER JOIN CAJATARJETAS CJ ON CF.CODFORMACOBRO = CJ.CODFORMACOBRO AND CF.CODINGRESO = CJ.CODINGRESO " & _
              " LEFT OUTER JOIN TIPOTARJETA T ON CJ.CODTARJETA = T.CODTARJETA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condiciones & " " & _
              " UNION ALL " & _
              " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " CI.FECINGRESO AS FECINGRESO, " & _
              " 'EFE' NUMFORCOBRO, 'EFECTIVO' AS CONCEPTO, " & _
              " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " -1 * CI.VUELTO AS IMPORTE, -1 * (CI.VUELTO * CI.COTIZACION1) AS IMPORTEINFORME, " & _
              " '' AS NUMTARJETA, '' AS TARJETA " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condiciones & " " & _
              " AND CI.VUELTO IS NOT NULL " & _
              " AND CI.VUELTO > 0 "
        ' A resumen of 0 sorts by date first, for a day-by-day listing; any other value groups by
        ' cash box across dates. Sorting uses the FECINGRESO value, not the dd/mm/yyyy FECHA text,
        ' so dates order chronologically.
        If resumen = 0 Then
            sql = sql & " ORDER BY FECINGRESO, NUMCAJA, CONCEPTO, NUMMONEDA, TARJETA "
        Else
            sql = sql & " ORDER BY NUMCAJA, CONCEPTO, NUMMONEDA, TARJETA "
        End If
        Try
            ' The Detalle and Cabecera tables filled below come from this XML read, so it must run
            ' before the reader loop.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader()

            While (dr.Read())
                row = ds.Tables("Detalle").NewRow()
                row("Campo1") = dr("FECHA")
                row("Campo2") = dr("CAJA")
                row("Campo3") = dr("NUMFORCOBRO")
                row("Campo4") = dr("CONCEPTO")
                ' An empty TARJETA marks non-card payments and the change rows; these show the
                ' currency code and name. Card rows show the card type instead and are flagged
                ' with TAR in Campo7.
                If dr("TARJETA") = "" Then
                    row("Campo5") = dr("NUMMONEDA")
                    row("Campo6") = dr("DESMONEDA")
                    row("Campo7") = ""
                Else
                    row("Campo5") = dr("NUMTARJETA")
                    row("Campo6") = dr("TARJETA")
                    row("Campo7") = "TAR"
                End If
                row("Numero1") = dr("IMPORTE")
                ' If the row is already in the requested currency, the raw amount is kept.
                ' Otherwise IMPORTEINFORME is divided by cotizacion and rounded to canDecimales.
                ' For example, 100 stored at COTIZACION1 7000 gives 700000; with cotizacion "7000"
                ' and 0 decimals, Numero2 is 100.
                If codMoneda = dr("CODMONEDA") Then
                    row("Numero2") = dr("IMPORTE")
                Else
                    row("Numero2") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                End If
                ' Payment methods whose code starts with NC are flagged in Campo10 so the report
                ' can treat them apart.
                If CStr(dr("NUMFORCOBRO")).Substring(0, 2) = "NC" Then
                    row("Campo10") = "NC"
                Else
                    row("Campo10") = ""
                End If
                ds.Tables("Detalle").Rows.Add(row)
            End While

            ' The single header row is added only after every detail row has been read. An
            ' exception inside the loop skips it.
            row = ds.Tables("Cabecera").NewRow()
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Errors are shown to the user, not rethrown, so the caller always gets the data set
            ' back, possibly partly filled or empty.
            MsgBox(ex.ToString())
        Finally
            ' The reader is closed before ser.Cerrar so the connection is released with no open
            ' reader on it.
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Summarises cash per date, cash box and currency in four blocks, numbered by ORDEN. Block 1
    ''' is invoice collections from CAJAFORMACOBRO, block 2 is incomes with TIPOINGRESO = 1, block 3
    ''' is outflows from CAJAEGRESOS negated, and block 4 is change given, negated.
    ''' condicionesIngreso feeds blocks 1, 2 and 4 (aliases CI, C, CB, M). condicionesEgreso feeds
    ''' block 3, which uses CE and FECHAMOVIMIENTO instead.
    ''' </summary>
    Public Function infComposicionMoneda(ByVal desdeCaja As String, _
                                      ByVal hastaCaja As String, _
                                      ByVal desdeFecha As String, _
                                      ByVal hastaFecha As String, _
                                      ByVal codMoneda As Long, _
                                      ByVal moneda As String, _
                                      ByVal cotizacion As String, _
                                      ByVal canDecimales As Integer, _
                                      ByVal condicionesIngreso As String, _
                                      ByVal condicionesEgreso As String) As DataSet
        ds.Clear()
        ' Each block groups on the stored date value, box and currency, and MAX over grouped
        ' columns just returns the group's one value. For example, two outflows of 50000 and 30000
        ' in one group give a single ORDEN 3 row of -80000. ORDEN is the last sort key, so within
        ' each date, box and currency the blocks print in order 1 to 4.
        sql = " /*COBRO DE FACTURAS CONTADO*/ " & _
              " SELECT 1 AS ORDEN, 'COBRO DE FACTURAS CONTADO' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CI.FECINGRESO), 103) AS FECHA, MAX(CI.FECINGRESO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & _
              " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
              " GROUP BY CI.FECINGRESO, C.NUMCAJA, M.CODMONEDA " & _
              " UNION ALL " & _
              " /*INGRESOS*/ " & _
              " SELECT 2 AS ORDEN, 'INGRESOS' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CI.FECINGRESO), 103) AS FECHA, MAX(CI.FECINGRESO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(CI.IMPORTE) AS IMPORTE, SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " AND CI.TIPOINGRESO = 1 " & _
              " GROUP BY CI.FECINGRESO, C.NUMCAJA, M.CODMONEDA " & _
              " UNION ALL " & _
              " /*EGRESOS*/ " & _
              " SELECT 3 AS ORDEN, 'EGRESOS' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CE.FECHAMOVIMIENTO), 103) AS FECHA, MAX(CE.FECHAMOVIMIENTO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(-1 * CE.IMPORTE) AS IMPORTE, SUM(-1 * (CE.IMPORTE * CE.COTIZACION1)) AS IMPORTEINFORME " & _
              " FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
              " WHERE CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & _
              " GROUP BY CE.FECHAMOVIMIENTO, C.NUMCAJA, M.CODMONEDA " & _
              " UNION ALL " & _
              " /*VUELTO*/ " & _
              " SELECT 4 AS ORDEN, 'VUELTO' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CI.FECINGRESO), 103) AS FECHA, MAX(CI.FECINGRESO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(-1 * CI.VUELTO) AS IMPORTE, SUM(-1 * (CI.VUELTO * CI.COTIZACION1)) AS IMPORTEINFORME " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " AND CI.VUELTO IS NOT NULL " & _
              " AND CI.VUELTO > 0 " & _
              " GROUP BY CI.FECINGRESO, C.NUMCAJA, M.CODMONEDA " & _
              " ORDER BY FECHAORDEN, NUMCAJA, NUMMONEDA, ORDEN "

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader()

            While (dr.Read())
                row = ds.Tables("Detalle").NewRow()
                row("Campo1") = dr("FECHA")
                row("Campo2") = dr("CAJA")
                ' ORDEN goes into Campo3 so the report layout can group and sort by block.
                row("Campo3") = dr("ORDEN")
                row("Campo4") = dr("TITULO")
                row("Campo5") = dr("NUMMONEDA")
                row("Campo6") = dr("DESMONEDA")
                row("Numero1") = dr("IMPORTE")
                ' Uses the same conversion rule as the payment-method listing: raw amount for the
                ' report currency, otherwise IMPORTEINFORME divided by cotizacion and rounded.
                If codMoneda = dr("CODMONEDA") Then
                    row("Numero2") = dr("IMPORTE")
                Else
                    row("Numero2") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                End If
                ds.Tables("Detalle").Rows.Add(row)

            End While

            row = ds.Tables("Cabecera").NewRow()
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Errors are only displayed, so a failed query returns the data set with whatever rows
            ' were already added.
            MsgBox(ex.ToString())
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
End Class
