Imports System.Data.SqlClient
Imports BD.BD
Imports Funcion.Funciones

Partial Public Class Informes

    ''' <summary>
    ''' Builds the daily collections summary and returns the shared ds. Each collection record
    ''' becomes one Detalle row, converted to the report currency when needed, and a single Cabecera
    ''' row echoes the filter ranges. The range parameters are only copied to the header; the actual
    ''' filtering comes from condiciones.
    ''' </summary>
    Public Function InfResumenCobranzasDiario(ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desdeCuenta As String, ByVal hastaCuenta As String, _
                                              ByVal desdeCobrador As String, ByVal hastaCobrador As String, ByVal desdeCliente As String, ByVal hastaCliente As String, _
                                              ByVal desdeMoneda As String, ByVal hastaMoneda As String, ByVal codMoneda As Integer, ByVal moneda As String, _
                                              ByVal cotizacion As Decimal, ByVal condiciones As String, ByVal formato As Byte) As DataSet
        ' Clear empties rows left in the shared dataset by a previous report before the layout
        ' file is read again.
        ds.Clear()

        Try
            ' The read must yield tables named "Detalle" and "Cabecera" with the Campo and Numero
            ' columns written below; otherwise NewRow throws and the outer handler shows the
            ' error.
            ds.ReadXml(direccion)

            ' Style 103 renders the date as dd/mm/yyyy for display. FECHAORDEN keeps the raw value
            ' because that text would sort by day before month.
            sql = " SELECT MAX(CONVERT(VARCHAR(10), C.FECHACOBRO, 103)) AS FECHA, "
            sql = sql & " MAX(C.FECHACOBRO) AS FECHAORDEN, "
            ' Clients with no plan account survive the left join and get account '0' and 'SIN
            ' CUENTA', so they group and sort together.
            sql = sql & " ISNULL(RTRIM(MAX(PL.NUMPLANCUENTA)), '0') AS NUMPLANCUENTA, "
            sql = sql & " ISNULL(RTRIM(MAX(PL.DESPLANCUENTA)), 'SIN CUENTA') AS DESPLANCUENTA, "

            sql = sql & " MAX(RTRIM(CO.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(CO.DESCOBRADOR)) AS DESCOBRADOR, "

            ' Because CODCOBRANZA is in the GROUP BY, each group is a single collection and the
            ' MAX calls only pick that row's values. The client name is surname, a space, then
            ' first name.
            sql = sql & " MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE, MAX(RTRIM(CL.APELLIDO)) + ' ' + MAX(RTRIM(CL.NOMBRE)) AS CLIENTE, "

            ' IMPORTE stays in the receipt currency, and COTIZACION is the receipt's own rate,
            ' used below for conversion.
            sql = sql & " MAX(C.MONEDARECIBO) AS CODMONEDA, MAX(C.COTIZACION1MR) AS COTIZACION, MAX(C.IMPORTERECIBO) AS IMPORTE "

            sql = sql & " FROM COBRANZAS C INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR "
            sql = sql & " INNER JOIN MONEDA M ON M.CODMONEDA = C.MONEDARECIBO "
            sql = sql & " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE "
            sql = sql & " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = CL.CODPLANCUENTA "

            ' condiciones is appended verbatim after the company filter. It must be empty or start
            ' with a connective such as " AND ..." that uses the aliases C, CO, M, CL or PL.
            sql = sql & " WHERE C.CODEMPRESA = " & empCodigo & condiciones
            ' Grouping on ISNULL(PL.CODPLANCUENTA, 0) matches the '0' placeholder selected for
            ' clients without an account.
            sql = sql & " GROUP BY C.FECHACOBRO, ISNULL(PL.CODPLANCUENTA, 0), C.CODCLIENTE, C.CODCOBRANZA "
            ' Account and client numbers are trimmed strings, so they sort as text: "10" comes
            ' before "9".
            sql = sql & " ORDER BY FECHAORDEN, NUMPLANCUENTA, NUMCLIENTE"
            ' The connection and command are shared fields. ser.Abrir opens sqlc, and the command
            ' is then pointed at it with the finished text.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader
            Try
                Do While dr.Read
                    row = ds.Tables("Detalle").NewRow
                    row("Campo1") = dr("FECHA")
                    row("Campo2") = dr("NUMPLANCUENTA")
                    row("Campo3") = dr("DESPLANCUENTA")
                    row("Campo4") = dr("NUMCLIENTE")
                    row("Campo5") = dr("CLIENTE")
                    row("Campo6") = dr("NUMCOBRADOR")
                    row("Campo7") = dr("DESCOBRADOR")

                    ' A receipt already in the report currency (codMoneda) is copied unchanged;
                    ' any other currency is converted.
                    If dr("CODMONEDA") = codMoneda Then
                        row("Numero1") = dr("IMPORTE")
                    Else
                        ' The amount goes through the receipt's rate and then the report's rate,
                        ' rounded to a whole number with ties to even. For example, 100 at rate 40
                        ' shown with cotizacion 1 gives 4000, and 25 at rate 1 shown with
                        ' cotizacion 2 gives 12.5, which rounds to 12.
                        row("Numero1") = Math.Round(dr("IMPORTE") * dr("COTIZACION") / cotizacion)
                    End If
                    ds.Tables("Detalle").Rows.Add(row)
                Loop
                ' The header row is added after the loop, so it exists even when the query returns
                ' no rows, but it is skipped if the loop throws.
                row = ds.Tables("Cabecera").NewRow
                row("Campo1") = empDescripcion
                row("Campo2") = desdeFecha
                row("Campo3") = hastaFecha
                row("Campo4") = desdeCuenta
                row("Campo5") = hastaCuenta
                row("Campo6") = desdeCobrador
                row("Campo7") = hastaCobrador
                row("Campo8") = desdeCliente
                row("Campo9") = hastaCliente
                row("Campo10") = desdeMoneda
                row("Campo11") = hastaMoneda
                row("Campo12") = moneda
                ' formato travels to the report in the header's Numero1 column.
                row("Numero1") = formato
                ds.Tables("Cabecera").Rows.Add(row)
            Catch ex As SqlException
                MsgBox(ex.ToString)
            Finally
                ser.Cerrar(sqlc)
            End Try
        Catch ex As Exception
            ' Any failure, including reading the layout file or opening the connection, is shown
            ' in a box instead of being thrown to the caller.
            MsgBox(ex.ToString)
        Finally
            ' Closing again here covers failures before the inner block is reached, such as an
            ' error in ExecuteReader.
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Same as the daily summary but keyed by month of collection. Each Detalle row still stands
    ''' for one collection record, labelled with its month instead of its date.
    ''' </summary>
    Public Function InfResumenCobranzasMensual(ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desdeCuenta As String, ByVal hastaCuenta As String, _
                                              ByVal desdeCobrador As String, ByVal hastaCobrador As String, ByVal desdeCliente As String, ByVal hastaCliente As String, _
                                              ByVal desdeMoneda As String, ByVal hastaMoneda As String, ByVal codMoneda As Integer, ByVal moneda As String, _
                                              ByVal cotizacion As Decimal, ByVal condiciones As String, ByVal formato As Byte) As DataSet
        ds.Clear()

        Try
            ds.ReadXml(direccion)

            ' Only the month number is kept, so the same month of different years gets the same
            ' label and sorts together.
            sql = " SELECT MAX(MONTH(C.FECHACOBRO)) AS MES, "
            sql = sql & " ISNULL(RTRIM(MAX(PL.NUMPLANCUENTA)), '0') AS NUMPLANCUENTA, "
            sql = sql & " ISNULL(RTRIM(MAX(PL.DESPLANCUENTA)), 'SIN CUENTA') AS DESPLANCUENTA, "

            sql = sql & " MAX(RTRIM(CO.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(CO.DESCOBRADOR)) AS DESCOBRADOR, "

            sql = sql & " MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE, MAX(RTRIM(CL.APELLIDO)) + ' ' + MAX(RTRIM(CL.NOMBRE)) AS CLIENTE, "

            sql = sql & " MAX(C.MONEDARECIBO) AS CODMONEDA, MAX(C.COTIZACION1MR) AS COTIZACION, MAX(C.IMPORTERECIBO) AS IMPORTE "

            sql = sql & " FROM COBRANZAS C INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR "
            sql = sql & " INNER JOIN MONEDA M ON M.CODMONEDA = C.MONEDARECIBO "
            sql = sql & " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE "
            sql = sql & " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = CL.CODPLANCUENTA "

            sql = sql & " WHERE C.CODEMPRESA = " & empCodigo & condiciones
            ' CODCOBRANZA in the grouping still gives one row per collection; the month only adds
            ' a key.
            sql = sql & " GROUP BY MONTH(C.FECHACOBRO), ISNULL(PL.CODPLANCUENTA, 0), C.CODCLIENTE, C.CODCOBRANZA "
            ' MES is the month number 1 to 12, so the ordering follows the calendar within a year
            ' but not across years.
            sql = sql & " ORDER BY MES, NUMPLANCUENTA, NUMCLIENTE"

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader
            Try
                Do While dr.Read
                    row = ds.Tables("Detalle").NewRow
                    ' The numeric month is passed to textomes, and its result is stored as the
                    ' row's label.
                    row("Campo1") = textomes(dr("MES"))
                    row("Campo2") = dr("NUMPLANCUENTA")
                    row("Campo3") = dr("DESPLANCUENTA")
                    row("Campo4") = dr("NUMCLIENTE")
                    row("Campo5") = dr("CLIENTE")
                    row("Campo6") = dr("NUMCOBRADOR")
                    row("Campo7") = dr("DESCOBRADOR")

                    If dr("CODMONEDA") = codMoneda Then
                        row("Numero1") = dr("IMPORTE")
                    Else
                        ' Same conversion and rounding as in the daily report: receipt rate, then
                        ' division by the report rate.
                        row("Numero1") = Math.Round(dr("IMPORTE") * dr("COTIZACION") / cotizacion)
                    End If
                    ds.Tables("Detalle").Rows.Add(row)
                Loop
                row = ds.Tables("Cabecera").NewRow
                row("Campo1") = empDescripcion
                row("Campo2") = desdeFecha
                row("Campo3") = hastaFecha
                row("Campo4") = desdeCuenta
                row("Campo5") = hastaCuenta
                row("Campo6") = desdeCobrador
                row("Campo7") = hastaCobrador
                row("Campo8") = desdeCliente
                row("Campo9") = hastaCliente
                row("Campo10") = desdeMoneda
                row("Campo11") = hastaMoneda
                row("Campo12") = moneda
                row("Numero1") = formato
                ds.Tables("Cabecera").Rows.Add(row)
            Catch ex As SqlException
                MsgBox(ex.ToString)
            Finally
                ser.Cerrar(sqlc)
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Returns the shared dataset, so the next report call clears the rows this caller
        ' received.
        Return ds
    End Function

End Class
