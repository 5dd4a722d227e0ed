Imports System.Data.SqlClient

Partial Public Class Informes

    ''' <summary>
    ''' Builds the payment-form catalogue report. Like the other report methods here, it clears the
    ''' shared ds, loads direccion into it, reads the company's rows into Detalle and adds one
    ''' Cabecera row with the company name. Because ds is a shared field returned by reference, the
    ''' next report call clears and refills a DataSet that a caller already holds.
    ''' </summary>
    Public Function InfTipoFormaCobro() As DataSet

        ds.Clear()
        sql = "SELECT RTRIM(V.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(V.DESFORCOBRO) AS DESFORCOBRO, " & _
            " RTRIM(V.FECGRA) AS FECGRA " & _
            " FROM TIPOFORMACOBRO V " & _
            " WHERE V.CODEMPRESA = " & empCodigo & " "
        Try
            ' After ReadXml, ds must hold tables named Detalle and Cabecera with the Campo columns
            ' used below. Otherwise NewRow fails and the catch shows the message.
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("NUMFORCOBRO")
                row("Campo2") = dr("DESFORCOBRO")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            ' The reader is closed before the header row is built.
            dr.Close()
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox("Error" + vbCrLf + ex.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' City catalogue joined to its department. tipo 1 orders by the zero-padded department and
    ''' city numbers, and any other value orders by the raw trimmed codes.
    ''' </summary>
    Public Function infCiudad(ByVal tipo As Byte) As DataSet
        ds.Clear()
        ' REPLICATE pads the trimmed number with zeros to five characters, so '9' becomes '00009'
        ' and sorts before '00042', while the raw text codes sort '42' before '9'. A number longer
        ' than five characters gives a negative count, REPLICATE then returns NULL, and NUMERO is
        ' NULL for that row.
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(C.NUMCIUDAD)))+LTRIM(RTRIM(C.NUMCIUDAD)) AS NUMERO, RTRIM(C.NUMCIUDAD) AS CODIGO, RTRIM(C.DESCIUDAD) AS DESCRIPCION," & _
            " REPLICATE('0',5-LEN(RTRIM(D.NUMDEPARTAMENTO)))+LTRIM(RTRIM(D.NUMDEPARTAMENTO)) AS DEPARTAMENTO," & _
            " RTRIM(D.NUMDEPARTAMENTO) AS CODIGODEPARTAMENTO," & _
            " RTRIM(D.DESDEPARTAMENTO) AS DESDEPARTAMENTO" & _
            " FROM CIUDAD C INNER JOIN DEPARTAMENTO D ON C.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
            " WHERE D.CODEMPRESA = " & empCodigo & _
            " ORDER BY "
        ' Any tipo other than 1, including 0, takes the else branch.
        If tipo = 1 Then sql += " DEPARTAMENTO, NUMERO" Else sql += " CODIGODEPARTAMENTO, CODIGO"
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' Each reader row becomes one Detalle row. An empty result leaves Detalle empty, but
            ' the Cabecera row is still added.
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("CODIGO")
                row("Campo3") = dr("DESDEPARTAMENTO")
                row("Campo2") = dr("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            dr.Close()
            row = ds.Tables("Cabecera").NewRow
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
    ''' Country catalogue, with the same padding and tipo rule as infCiudad and no parent table.
    ''' </summary>
    Public Function infPais(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(NUMPAIS)))+LTRIM(RTRIM(NUMPAIS)) AS NUMERO, RTRIM(NUMPAIS) AS CODIGO, RTRIM(DESPAIS) AS DESCRIPCION FROM PAIS WHERE CODEMPRESA = " & empCodigo & _
            " ORDER BY "
        If tipo = 1 Then sql += " NUMERO" Else sql += " CODIGO"
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("CODIGO")
                row("Campo2") = dr("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            dr.Close()
            row = ds.Tables("Cabecera").NewRow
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
    ''' Department catalogue joined to its country. The country description goes to Campo3, and tipo
    ''' 1 sorts by the padded country number, then the padded department number.
    ''' </summary>
    Public Function infDepartamento(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(D.NUMDEPARTAMENTO)))+LTRIM(RTRIM(D.NUMDEPARTAMENTO)) AS NUMERO, RTRIM(D.NUMDEPARTAMENTO) AS CODIGO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION," & _
            " REPLICATE('0',5-LEN(RTRIM(P.NUMPAIS)))+LTRIM(RTRIM(P.NUMPAIS)) AS PAIS, RTRIM(P.NUMPAIS) AS CODIGOPAIS, RTRIM(P.DESPAIS) AS DESPAIS" & _
            " FROM DEPARTAMENTO D INNER JOIN PAIS P ON D.CODPAIS = P.CODPAIS" & _
            " WHERE D.CODEMPRESA = " & empCodigo & _
            " ORDER BY "
        If tipo = 1 Then sql += " PAIS, NUMERO" Else sql += " CODIGOPAIS, CODIGO"
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("CODIGO")
                row("Campo3") = dr("DESPAIS")
                row("Campo2") = dr("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            dr.Close()
            row = ds.Tables("Cabecera").NewRow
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
    ''' Zone catalogue joined to its city. The company filter applies to the zone, and the city
    ''' description goes to Campo3.
    ''' </summary>
    Public Function infZona(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(Z.NUMZONA)))+LTRIM(RTRIM(Z.NUMZONA)) AS NUMERO, RTRIM(Z.NUMZONA) AS CODIGO, RTRIM(Z.DESZONA) AS DESCRIPCION," & _
            " REPLICATE('0',5-LEN(RTRIM(C.NUMCIUDAD)))+LTRIM(RTRIM(C.NUMCIUDAD)) AS CIUDAD, RTRIM(C.NUMCIUDAD) AS CODIGOCIUDAD, RTRIM(C.DESCIUDAD) AS DESCIUDAD" & _
            " FROM ZONA Z INNER JOIN CIUDAD C ON Z.CODCIUDAD = C.CODCIUDAD" & _
            " WHERE Z.CODEMPRESA = " & empCodigo & _
            " ORDER BY "
        If tipo = 1 Then sql += " CIUDAD, NUMERO" Else sql += " CODIGOCIUDAD, CODIGO"
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("CODIGO")
                row("Campo3") = dr("DESCIUDAD")
                row("Campo2") = dr("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            dr.Close()
            row = ds.Tables("Cabecera").NewRow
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
    ''' Voucher-type catalogue with one column per usage flag. Each CASE turns 1 into 'X' and 0 into
    ''' a blank. Any other value, including NULL, yields NULL, which reaches the report row as
    ''' DBNull.
    ''' </summary>
    Public Function infTipoComprobante(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = " SELECT REPLICATE('0',5-LEN(RTRIM(NUMTIPOCOMPRO)))+LTRIM(RTRIM(NUMTIPOCOMPRO)) AS NUMERO," & _
            " RTRIM(TC.NUMTIPOCOMPRO) AS CODIGO," & _
            " RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION, " & _
            " 'COMPRAS' = " & _
            " CASE " & _
            " WHEN TC.COMPRAS = 1 THEN 'X' " & _
            " WHEN TC.COMPRAS = 0 THEN ' ' " & _
            " END, " & _
            " 'VENTAS' = " & _
            " CASE " & _
            " WHEN TC.VENTAS = 1 THEN 'X' " & _
            " WHEN TC.VENTAS = 0 THEN ' ' " & _
            " END, " & _
            " 'COBROS' = " & _
            " CASE " & _
            " WHEN TC.COBROS = 1 THEN 'X' " & _
            " WHEN TC.COBROS = 0 THEN ' ' " & _
            " END, " & _
            " 'PAGOS' = " & _
            " CASE " & _
            " WHEN TC.PAGOS = 1 THEN 'X' " & _
            " WHEN TC.PAGOS = 0 THEN ' ' " & _
            " END, " & _
            " 'INVENTARIO' = " & _
            " CASE " & _
            " WHEN TC.INVENTARIO = 1 THEN 'X' " & _
            " WHEN TC.INVENTARIO = 0 THEN ' ' " & _
            " END, " & _
            " 'NCREDITO' = " & _
            " CASE " & _
            " WHEN TC.NCREDITO = 1 THEN 'X' " & _
            " WHEN TC.NCREDITO = 0 THEN ' ' " & _
            " END, " & _
            " 'NDEBITO' = " & _
            " CASE " & _
            " WHEN TC.NDEBITO = 1 THEN 'X' " & _
            " WHEN TC.NDEBITO = 0 THEN ' ' " & _
            " END, " & _
            " 'OTROS' = " & _
            " CASE " & _
            " WHEN TC.OTROS = 1 THEN 'X' " & _
            " WHEN TC.OTROS = 0 THEN ' ' " & _
            " END, " & _
            " ISNULL(RTRIM(PC.NUMPLANCUENTA),' ') AS CUENTA, " & _
            " ISNULL(RTRIM(PC.DESPLANCUENTA), ' ') AS DESCUENTA " & _
            " FROM TIPOCOMPROBANTE TC " & _
            " LEFT OUTER JOIN PLANCUENTAS PC ON PC.CODPLANCUENTA = TC.CODPLANCUENTA " & _
            " WHERE TC.CODEMPRESA = " & empCodigo & " " & _
            " ORDER BY "

        If tipo = 1 Then sql += " NUMERO" Else sql += " CODIGO"
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("CODIGO")
                row("Campo2") = dr("DESCRIPCION")
                ' The flags fill Campo3 and Campo6 to Campo12, and Campo4 and Campo5 stay unset.
                row("Campo3") = dr("COMPRAS")
                row("Campo6") = dr("VENTAS")
                row("Campo7") = dr("COBROS")
                row("Campo8") = dr("PAGOS")
                row("Campo9") = dr("INVENTARIO")
                row("Campo10") = dr("NCREDITO")
                row("Campo11") = dr("NDEBITO")
                row("Campo12") = dr("OTROS")
                ' The left join keeps types with no linked account. ISNULL then gives a single
                ' blank for both the account number and its description.
                row("Campo13") = dr("CUENTA")
                row("Campo14") = dr("DESCUENTA")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            dr.Close()
            row = ds.Tables("Cabecera").NewRow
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
    ''' Currency rate report. condicion is spliced right after the company filter inside the join
    ''' condition, so it must start with AND. It must also end with a space or be empty, because
    ''' ORDER BY follows with no space. Since the join is inner, these conditions filter rows just
    ''' as a WHERE clause would.
    ''' </summary>
    Public Function InfRangoMonedaCotizacion(ByVal desdeMoneda As String, ByVal hastaMoneda As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal condicion As String) As DataSet
        ds.Clear()
        ' FECHA is text in style 103 (dd/mm/yyyy) for display only. Ordering uses the real
        ' FECHAMOVIMIENTO, so rows sort by time rather than by day number.
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(M.NUMMONEDA)))+LTRIM(RTRIM(M.NUMMONEDA)) AS NUMERO, RTRIM(M.NUMMONEDA)AS CODIGO, RTRIM(M.DESMONEDA) AS DESCRIPCION," & _
            " C.FACTORCOBRO AS COMPRA, C.FACTORVENTA AS VENTA," & _
            " CONVERT(VARCHAR (10), C.FECHAMOVIMIENTO, 103) AS FECHA" & _
            " FROM MONEDA M" & _
            " INNER JOIN COTIZACION C ON C.CODMONEDA = M.CODMONEDA" & _
            " AND C.CODEMPRESA = " & empCodigo & " " & condicion & _
            "ORDER BY NUMERO, C.FECHAMOVIMIENTO"
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("CODIGO")
                row("Campo2") = dr("DESCRIPCION")
                row("Campo3") = dr("FECHA")
                ' Numero1 and Numero2 hold the buy and sell factors as numbers, while the code and
                ' date stay text.
                row("Numero1") = dr("COMPRA")
                row("Numero2") = dr("VENTA")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            dr.Close()
            ' The header repeats the requested ranges exactly as received.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo2") = desdeMoneda
            row("Campo3") = hastaMoneda
            row("Campo4") = desdeFecha
            row("Campo5") = hastaFecha
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Detail of one cash transfer: the egreso row joined to the ingreso it fed, with both boxes,
    ''' branches, cashiers and currencies. Every join is inner, so if any linked row is missing,
    ''' Detalle stays empty while the header is still added.
    ''' </summary>
    Public Function InfTransferenciaCaja(ByVal CodigoIngreso As String, ByVal codEmpresa As String) As DataSet
        ds.Clear()
        sql = " SELECT CE.CODEGRESO as CODIGO, " & _
            " CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & _
            " CAST((ROUND(CE.IMPORTE, 2)) AS VARCHAR(20)) AS IMPORTE, " & _
            " Cori.NUMEROCAJA AS CajaOrigen, " & _
            " Sori.NUMSUCURSAL as NumSucursalOrigen, Sori.DESSUCURSAL as SucursalOrigen, Cobori.NUMCOBRADOR as NumCajeroOrigen, Cobori.DESCOBRADOR as CajeroOrigen, " & _
            " Cdes.NUMEROCAJA AS CajaDestino, Sdes.NUMSUCURSAL as NumSucursalDestino, Sdes.DESSUCURSAL as SucursalDestino, Cobdes.NUMCOBRADOR as NumCajeroDestino, Cobdes.DESCOBRADOR as CajeroDestino, " & _
            " Mori.NUMMONEDA AS NumMonedaOrigen, " & _
            " Mori.DESMONEDA as DesMonedaOrigen, " & _
            " Mdes.NUMMONEDA AS NumMonedaDestino, Mdes.DESMONEDA as DesMonedaDestino, ce.observacion " & _
            " FROM CAJAEGRESOS CE " & _
            "  INNER JOIN CAJAINGRESOS CI ON CI.CODINGRESO = CE.CODINGRESOTRANSF  " & _
            "  INNER JOIN CAJA Cori ON Cori.NUMCAJA = CE.NUMCAJA " & _
            "  INNER JOIN CAJA Cdes ON Cdes.NUMCAJA = CI.NUMCAJA " & _
            "  INNER JOIN SUCURSAL Sori ON Sori.CODSUCURSAL = Cori.CODSUCURSAL " & _
            "  INNER JOIN SUCURSAL Sdes ON Sdes.CODSUCURSAL = Cdes.CODSUCURSAL " & _
            "  INNER JOIN COBRADOR Cobori ON Cobori.CODCOBRADOR = Cori.CODCOBRADOR " & _
            "  INNER JOIN COBRADOR Cobdes ON Cobdes.CODCOBRADOR = Cdes.CODCOBRADOR " & _
            "  INNER JOIN MONEDA Mori ON Mori.CODMONEDA = CE.CODMONEDA " & _
            "  INNER JOIN MONEDA Mdes ON Mdes.CODMONEDA = CI.CODMONEDA " & _
            "  WHERE CE.CODEGRESO = @CodigoIngreso AND CE.CODEMPRESA = @codEmpresa "
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' cmd is shared with the other report methods. Leftover parameters are cleared before
            ' these are added and again in Finally, so cmd leaves this method with no parameters.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodigoIngreso", CodigoIngreso)
            cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa)
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr("CODIGO")
                row("Campo2") = dr("FECHA")
                row("Campo3") = dr("CajaOrigen")
                row("Campo4") = dr("SucursalOrigen")
                row("Campo5") = dr("CajeroOrigen")

                ' Origin data fills Campo3 to Campo5 and Campo9 to Campo12. Destination data fills
                ' Campo6 to Campo8 and Campo13 to Campo16.
                row("Campo9") = dr("NumSucursalOrigen")
                row("Campo10") = dr("NumCajeroOrigen")
                row("Campo11") = dr("NumMonedaOrigen")
                row("Campo12") = dr("DesMonedaOrigen")

                row("Campo6") = dr("CajaDestino")
                row("Campo7") = dr("SucursalDestino")
                row("Campo8") = dr("CajeroDestino")

                row("Campo13") = dr("NumSucursalDestino")
                row("Campo14") = dr("NumCajeroDestino")
                row("Campo15") = dr("NumMonedaDestino")
                row("Campo16") = dr("DesMonedaDestino")
                ' When no exact match exists, the reader resolves column names without regard to
                ' case, so Observacion finds the lowercase alias.
                row("Campo17") = dr("Observacion")

                ' IMPORTE arrives as text from CAST(ROUND(...,2) AS VARCHAR), which writes a dot
                ' separator. Val always reads a dot as the decimal point, so '1234.50' becomes
                ' 1234.5 whatever the culture.
                row("Numero1") = Val(dr("Importe"))

                ds.Tables("Detalle").Rows.Add(row)
            End While
            dr.Close()
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The IsNot Nothing check keeps Finally from raising a second exception on a missing
            ' cmd.
            If cmd IsNot Nothing Then cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try

        Return ds
    End Function

End Class
