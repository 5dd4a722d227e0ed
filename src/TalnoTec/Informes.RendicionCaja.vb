Imports System.Data.SqlClient
Imports Funcion

Partial Public Class Informes

#Region " Informes - Caja "

    ''' <summary>
    ''' Builds the cash-closing sheet for one report run. It fills one Detalle row for each movement
    ''' returned by a single UNION ALL query, then adds one Cabecera row. The three condiciones
    ''' arguments are raw SQL fragments placed right after each "CODEMPRESA = empCodigo" test, so
    ''' each must be empty or start with AND. They can use only the alias of that part: CI for
    ''' income, CE for expenses and V for sales. Caja, Fecha and moneda only reach the header.
    ''' codMoneda, cotizacion and canDecimales drive the conversion into the report currency.
    ''' </summary>
    Public Function infPlanillaRendicionCaja(ByVal Caja As String, _
                                             ByVal Fecha As String, _
                                             ByVal codMoneda As Long, _
                                             ByVal moneda As String, _
                                             ByVal cotizacion As String, _
                                             ByVal canDecimales As Integer, _
                                             ByVal condicionesIngreso As String, _
                                             ByVal condicionesEgreso As String, _
                                             ByVal condicionesVenta As String) As DataSet

        ' ds is shared with the other report builders, so its rows are emptied before this sheet
        ' is built.
        ds.Clear()

        ' Six SELECTs feed the sheet, and ORDEN tags each section. 1 covers contado payments, one
        ' row per payment method, with any card joined in. A second ORDEN 1 part turns change
        ' handed back (VUELTO > 0) into a negative EFE row, for example change of 5000 gives
        ' IMPORTE -5000. 2 covers credit sales (MODALIDADPAGO = 1, ESTADO = 0). 3 covers voided
        ' sales (ESTADO = 1). 4 covers miscellaneous income (TIPOINGRESO = 1). 5 covers expenses.
        ' Column names come from the first SELECT, which is why the unnamed RTRIM(CE.OBSERVACION)
        ' lands in OBSERVACION. IMPORTEINFORME is the amount times the rate stored on the
        ' movement. Rows sort by date, then box, then section.
        sql = " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " CI.FECINGRESO AS FECHAORDEN, " & _
              " 1 AS ORDEN, 'Ventas por Factura Contado' AS TITULO, " & _
              " RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS CONCEPTO, '' AS OBSERVACION, " & _
              " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " CF.IMPORTE, (CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, " & _
              " ISNULL(RTRIM(T.NUMTIPOTARJE), '') AS NUMTARJETA, ISNULL(RTRIM(DESTARJETA), '') AS TARJETA " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & _
              " INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " & _
              " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & _
              " LEFT OUTER JOIN CAJATARJETAS CJ ON CF.CODFORMACOBRO = CJ.CODFORMACOBRO AND CF.CODINGRESO = CJ.CODINGRESO " & _
              " LEFT OUTER JOIN TIPOTARJETA T ON CJ.CODTARJETA = T.CODTARJETA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " UNION ALL " & _
              " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " CI.FECINGRESO AS FECHAORDEN, " & _
              " 1 AS ORDEN, 'Ventas por Factura Contado' AS TITULO, " & _
              " 'EFE' NUMFORCOBRO, 'EFECTIVO' AS CONCEPTO, " & _
              " '' AS OBSERVACION, " & _
              " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " -1 * CI.VUELTO AS IMPORTE, -1 * (CI.VUELTO * CI.COTIZACION1) AS IMPORTEINFORME, " & _
              " '' AS NUMTARJETA, '' AS TARJETA " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " AND CI.VUELTO IS NOT NULL " & _
              " AND CI.VUELTO > 0 " & _
              " UNION ALL " & _
              " SELECT CONVERT(VARCHAR, V.FECHAVENTA, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " V.FECHAVENTA AS FECHAORDEN, " & _
              " 2 AS ORDEN, 'Ventas por Factura Crédito' AS TITULO, " & _
              " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO," & _
              " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " & _
              " '' AS OBSERVACION, " & _
              " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & _
              " ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " & _
              " '' AS NUMTARJETA, '' AS TARJETA " & _
              " FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " & _
              " INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
              " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & _
              " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              " WHERE V.CODEMPRESA = " & empCodigo & " " & condicionesVenta & " AND V.MODALIDADPAGO = 1 " & _
              " AND V.ESTADO = 0 " & _
              " UNION ALL " & _
              " SELECT CONVERT(VARCHAR, V.FECHAVENTA, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " V.FECHAVENTA AS FECHAORDEN, " & _
              " 3 AS ORDEN, 'Facturas Anuladas' AS TITULO, " & _
              " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO," & _
              " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " & _
              " '' AS OBSERVACION, " & _
              " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & _
              " ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " & _
              " '' AS NUMTARJETA, '' AS TARJETA " & _
              " FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " & _
              " INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
              " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & _
              " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              " WHERE V.CODEMPRESA = " & empCodigo & " " & condicionesVenta & " AND V.ESTADO = 1 " & _
              " UNION ALL " & _
              " SELECT CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " & _
              " 4 AS ORDEN, 'Ingresos Varios' AS TITULO, " & _
              " RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
              " '' AS OBSERVACION, " & _
              " CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " CI.IMPORTE AS IMPORTE, " & _
              " (CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, " & _
              " '' AS NUMTARJETA, '' AS TARJETA " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
              " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " AND CI.TIPOINGRESO = 1 " & _
              " UNION ALL " & _
              " SELECT CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & _
              " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " CE.FECHAMOVIMIENTO AS FECHAORDEN, " & _
              " 5 AS ORDEN, 'Egresos Varios' AS TITULO, " & _
              " RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
              " RTRIM(CE.OBSERVACION), " & _
              " CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              " CE.IMPORTE AS IMPORTE, " & _
              " (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & _
              " '' AS NUMTARJETA, '' AS TARJETA " & _
              " FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
              " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " WHERE CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & " ORDER BY FECHAORDEN, NUMCAJA, ORDEN, CONCEPTO, NUMMONEDA, TARJETA "

        Try
            ' Loads the file named by the shared direccion into ds before any row is created,
            ' because the loop below needs the Detalle and Cabecera tables to exist.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Rows are streamed from a reader rather than filled into a table. The reader is
            ' closed in Finally before the connection.
            dr = cmd.ExecuteReader
            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("FECHA")
                row.Item("Campo2") = dr.Item("CAJA")
                row.Item("Campo3") = dr.Item("NUMFORCOBRO")
                row.Item("Campo4") = dr.Item("CONCEPTO")
                ' Only the first SELECT can return a non-empty TARJETA, and ISNULL makes it ''
                ' when there is no card. The other parts return the literal '', so this comparison
                ' never meets DBNull. Card lines show the card code and name in the currency
                ' columns and are marked "TAR" in Campo7.
                If dr.Item("TARJETA") = "" Then
                    row.Item("Campo5") = dr.Item("NUMMONEDA")
                    row.Item("Campo6") = dr.Item("DESMONEDA")
                    row.Item("Campo7") = ""
                Else
                    row.Item("Campo5") = dr.Item("NUMTARJETA")
                    row.Item("Campo6") = dr.Item("TARJETA")
                    row.Item("Campo7") = "TAR"
                End If
                ' Numero1 always keeps the amount in the movement's own currency. Numero2 holds
                ' the same amount expressed in the report currency.
                row.Item("Numero1") = dr.Item("IMPORTE")
                ' The amount is copied when the movement is already in the report currency.
                ' Otherwise the locally valued IMPORTEINFORME is divided by the report rate and
                ' rounded to canDecimales. For example, 1460000 at a stored rate of 1, reported
                ' with cotizacion "7300" and 2 decimals, prints 200. cotizacion is a string and is
                ' converted to a number by the division.
                If codMoneda = dr.Item("CODMONEDA") Then
                    row.Item("Numero2") = dr.Item("IMPORTE")
                Else
                    row.Item("Numero2") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                End If
                Try
                    ' Campo10 marks rows whose NUMFORCOBRO text starts with "NC". A value shorter
                    ' than two characters makes Substring throw, and a null makes CStr throw. The
                    ' local Catch turns either case into an empty mark, so one odd row cannot
                    ' abort the whole sheet.
                    If CStr(dr.Item("NUMFORCOBRO")).Substring(0, 2) = "NC" Then
                        row.Item("Campo10") = "NC"
                    Else
                        row.Item("Campo10") = ""
                    End If
                Catch ex As Exception
                    row.Item("Campo10") = ""
                End Try
                ' ORDEN and TITULO are copied through so the layout can group and caption the five
                ' sections in the order the query sorted them.
                row.Item("Campo11") = dr.Item("ORDEN")
                row.Item("Campo12") = dr.Item("TITULO")
                row.Item("Campo13") = dr.Item("OBSERVACION")
                ds.Tables("Detalle").Rows.Add(row)
            Loop
            ' Exactly one header row is added, after all detail rows. It carries the company name
            ' from empDescripcion and the caller's box, date, currency and rate. cotizacion is
            ' stored into the numeric Numero2 column.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = Fecha
            row.Item("Campo4") = Caja
            row.Item("Campo6") = moneda
            row.Item("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' Errors are only shown. The DataSet is still returned with whatever detail rows were
            ' added before the failure, and without the header row if the loop failed.
            MsgBox(ex.ToString)
        Finally
            ' Reader first, then connection. The reader must be released before ser.Cerrar closes
            ' sqlc.
            dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

#End Region

#Region " Informes - Caja - Rango "
    ''' <summary>
    ''' Builds a totals report for a range of cash boxes. Each Detalle row is one box, one concept
    ''' and one currency summed over the movements that the condition fragments select. Income
    ''' totals go to one pair of amount columns and expense totals to another. The desde and hasta
    ''' arguments only reach the header. The actual range filtering must come from
    ''' condicionesIngreso (alias CI) and condicionesEgreso (alias CE), appended as raw SQL after
    ''' the company test.
    ''' </summary>
    Public Function infRangoTotalConceptoCaja(ByVal desdeCaja As String, _
                                              ByVal hastaCaja As String, _
                                              ByVal desdeFecha As String, _
                                              ByVal hastaFecha As String, _
                                              ByVal codMoneda As Long, _
                                              ByVal moneda As String, _
                                              ByVal cotizacion As String, _
                                              ByVal canDecimales As Integer, _
                                              ByVal tipo As Integer, _
                                              ByVal condicionesIngreso As String, _
                                              ByVal condicionesEgreso As String) As DataSet

        ' ds is shared, so rows left by an earlier report are removed first.
        ds.Clear()

        ' Four grouped SELECTs are joined with UNION ALL, using comma joins whose WHERE tests act
        ' as inner joins. Miscellaneous income (TIPOINGRESO = 1) is grouped by box, type and
        ' currency. Expenses are grouped the same way. Contado payments (TIPOINGRESO = 0) are
        ' grouped by box, payment method and currency. Change is grouped by box and currency and
        ' negated, for example VUELTO 2000 and 3000 give IMPORTE -5000. MAX around values that are
        ' constant within a group just picks that value. In the change part, SUM skips nulls, so a
        ' group with no change gives a null IMPORTE while IMPORTEINFORME is forced to 0.
        ' MOVIMIENTO is 1 for income-side parts and 2 for expenses.
        sql = "/*INGRESOS*/ " & _
              "SELECT MAX(1) AS MOVIMIENTO, " & _
              "MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, " & _
              "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & _
              "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & _
              "MAX(C.NUMCAJA) AS NUMCAJA, " & _
              "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              "MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO , " & _
              "MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, " & _
              "MAX(CI.CODMONEDA) AS CODMONEDA, " & _
              "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
              "SUM(CI.IMPORTE) AS IMPORTE, " & _
              "SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME " & _
              "FROM CAJAINGRESOS CI, CAJA C, TIPOEGRESO TE, MONEDA M, COBRADOR CB " & _
              "WHERE CI.NUMCAJA = C.NUMCAJA " & _
              "AND C.CODCOBRADOR = CB.CODCOBRADOR " & _
              "AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
              "AND CI.CODMONEDA = M.CODMONEDA " & _
              "AND CI.TIPOINGRESO = 1 " & _
              "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
              "GROUP BY C.NUMCAJA, CI.CODTIPOEGRESO, CI.CODMONEDA " & _
              "UNION ALL " & _
              "/*EGRESOS*/ " & _
              "SELECT MAX(2) AS MOVIMIENTO, " & _
              "MAX(CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103)) AS FECHA, " & _
              "MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, " & _
              "MAX(CAST(CE.FECGRA AS DATETIME)) AS HORAORDEN, " & _
              "MAX(C.NUMCAJA) AS NUMCAJA, " & _
              "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              "MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO, " & _
              "MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, " & _
              "MAX(CE.CODMONEDA) AS CODMONEDA, " & _
              "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
              "SUM(CE.IMPORTE) AS IMPORTE, " & _
              "SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME " & _
              "FROM CAJAEGRESOS CE, CAJA C, TIPOEGRESO TE, MONEDA M, COBRADOR CB " & _
              "WHERE CE.NUMCAJA = C.NUMCAJA " & _
              "AND C.CODCOBRADOR = CB.CODCOBRADOR " & _
              "AND CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
              "AND CE.CODMONEDA = M.CODMONEDA " & _
              "AND CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & " " & _
              "GROUP BY C.NUMCAJA, CE.CODTIPOEGRESO, CE.CODMONEDA " & _
              "UNION ALL " & _
              "/*FACTURAS COBRADAS*/ " & _
              "SELECT MAX(1) AS MOVIMIENTO, " & _
              "MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, " & _
              "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & _
              "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & _
              "MAX(C.NUMCAJA) AS NUMCAJA, " & _
              "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              "MAX(RTRIM(TF.NUMFORCOBRO)) AS TIPO, " & _
              "MAX(RTRIM(TF.DESFORCOBRO) + ' POR FACTURAS CONTADO ') AS CONCEPTO, " & _
              "MAX(CF.CODMONEDA) AS CODMONEDA, " & _
              "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
              "SUM(CF.IMPORTE) AS IMPORTE, " & _
              "SUM(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME " & _
              "FROM CAJAINGRESOS CI, CAJA C, CAJAFORMACOBRO CF, TIPOFORMACOBRO TF, MONEDA M, COBRADOR CB " & _
              "WHERE CI.NUMCAJA = C.NUMCAJA " & _
              "AND C.CODCOBRADOR = CB.CODCOBRADOR " & _
              "AND CI.CODINGRESO = CF.CODINGRESO " & _
              "AND CF.CODFORCOBRO = TF.CODFORCOBRO " & _
              "AND CF.CODMONEDA = M.CODMONEDA " & _
              "AND CI.TIPOINGRESO = 0 " & _
              "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
              "GROUP BY C.NUMCAJA, CF.CODFORCOBRO, CF.CODMONEDA " & _
              "UNION ALL " & _
              "/*VUELTO*/ " & _
              "SELECT MAX(1) AS MOVIMIENTO, " & _
              "MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, " & _
              "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & _
              "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & _
              "MAX(C.NUMCAJA) AS NUMCAJA, " & _
              "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              "MAX('EFE') AS TIPO, " & _
              "('EFECTIVO POR FACTURAS CONTADO ') AS CONCEPTO, " & _
              "MAX(CI.CODMONEDA) AS CODMONEDA, " & _
              "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
              "SUM(CI.VUELTO) * -1 AS IMPORTE, " & _
              "ISNULL(SUM(CI.VUELTO * CI.COTIZACION1), 0) * -1 AS IMPORTEINFORME " & _
              "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRADOR CB " & _
              "WHERE CI.NUMCAJA = C.NUMCAJA " & _
              "AND C.CODCOBRADOR = CB.CODCOBRADOR " & _
              "AND CI.CODMONEDA = M.CODMONEDA " & _
              "AND CI.TIPOINGRESO = 0 " & _
              "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
              "GROUP BY C.NUMCAJA, CI.CODMONEDA " & _
              "ORDER BY CAJA, MOVIMIENTO, CONCEPTO, NUMMONEDA"

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The reader returns rows already sorted by box, side (MOVIMIENTO), concept and
            ' currency, which is the order the report prints them.
            dr = cmd.ExecuteReader
            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("MOVIMIENTO")
                row.Item("Campo2") = dr.Item("CAJA")
                row.Item("Campo3") = dr.Item("CONCEPTO")
                row.Item("Campo4") = dr.Item("NUMMONEDA")
                ' Side decides the columns. MOVIMIENTO 1 fills Numero1 and Numero2, and 2 fills
                ' Numero3 and Numero4, leaving the other pair empty. So income and expense totals
                ' print in separate columns of the same table. The report-currency figure is
                ' copied or converted by dividing IMPORTEINFORME by cotizacion, as in the closing
                ' sheet above.
                If dr.Item("MOVIMIENTO") = 1 Then
                    row.Item("Numero1") = dr.Item("IMPORTE")
                    If codMoneda = dr.Item("CODMONEDA") Then
                        row.Item("Numero2") = dr.Item("IMPORTE")
                    Else
                        row.Item("Numero2") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                Else
                    row.Item("Numero3") = dr.Item("IMPORTE")
                    If codMoneda = dr.Item("CODMONEDA") Then
                        row.Item("Numero4") = dr.Item("IMPORTE")
                    Else
                        row.Item("Numero4") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                End If

                ds.Tables("Detalle").Rows.Add(row)
            Loop
            ' One header row follows the details and holds the company name and the range,
            ' currency and rate the caller passed in.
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
            ' Failures are shown in a message box and the partly filled DataSet is still returned
            ' to the caller.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function
#End Region

End Class
