Imports System.Data.SqlClient
Imports Funcion
Imports BD

Partial Public Class Informes

    ''' <summary>
    ''' Builds the per-collection report in ds. For each collection picked by the main query it adds
    ''' one Detalle row per payment line or affected-invoice line, then adds a single Cabecera row
    ''' that labels the filters. condiciones is spliced into the WHERE clause and orden into the
    ''' ORDER BY, so both must be SQL text. The client, collector and date parameters only label the
    ''' header. Errors are shown with MsgBox and ds is returned anyway, possibly holding only part
    ''' of the rows.
    ''' </summary>
    Public Function InfRendicionCobranzas(ByVal moneda_informe As Long, ByVal moneda_descripcion As String, ByVal cotizacion As Decimal,
                                          ByVal CanDecimales As Integer, ByVal cliente_desde As String,
                                          ByVal cliente_descripcion_desde As String, ByVal cliente_hasta As String,
                                          ByVal cliente_descripcion_hasta As String, ByVal cobrador_desde As String,
                                          ByVal cobrador_descripcion_desde As String, ByVal cobrador_hasta As String,
                                          ByVal cobrador_descripcion_hasta As String, ByVal fecha_desde As String,
                                          ByVal fecha_hasta As String, ByVal codMoneda As Long, Optional ByVal condiciones As String = "", Optional ByVal orden As String = "") As DataSet
        ' ds is used by both report methods, so Clear drops the rows left by any earlier call
        ' before new ones are loaded; the table definitions are kept.
        ds.Clear()

        Try
            ' Returns one row per collection (GROUP BY C.CODCOBRANZA), with every other column
            ' wrapped in MAX so the grouping is valid. NUMCOBRADORORDEN left-pads the collector
            ' number with zeros to ten characters so that text order follows numeric order: '7'
            ' becomes '0000000007' and sorts before '0000000012'. IMPORTERECIBOINFORME is the
            ' receipt amount times COTIZACION1MR and is used below when the currencies differ. The
            ' COUNT subquery keeps only collections that have at least one CAJAFACTURASCREDITO
            ' row.
            sql = "SELECT MAX(CB.NUMCOBRADOR) AS NUMCOBRADOR, REPLICATE('0',10-LEN(MAX(CB.NUMCOBRADOR)))+LTRIM(RTRIM(MAX(CB.NUMCOBRADOR))) AS NUMCOBRADORORDEN, " & _
                  "MAX(RTRIM(CB.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(CB.DESCOBRADOR)) AS COBRADOR, MAX(C.MONEDARECIBO) AS CODMONEDA, C.CODCOBRANZA AS CODCOBRANZA, " & _
                  "MAX(CONVERT(VARCHAR(10), C.FECHACOBRO,103)) AS FECHACREDITO, ISNULL(MAX(RTRIM(TC.NUMTIPOCOMPRO)),'') AS TIPOCREDITO, " & _
                  "ISNULL(MAX(RTRIM(C.NUMCOMPROBANTE)),'') AS NROCREDITO, " & _
                  "MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
                  "MAX(RTRIM(Z.DESZONA)) AS ZONA, " & _
                  "MAX(C.IMPORTERECIBO) AS IMPORTERECIBO, " & _
                  "MAX(C.IMPORTERECIBO * C.COTIZACION1MR) AS IMPORTERECIBOINFORME " & _
                  "FROM COBRANZAS C, SUCURSAL S, COBRADOR CB, TIPOCOMPROBANTE TC, MONEDA M, CLIENTES CL, ZONA Z " & _
                  "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & _
                  "AND C.CODCOBRADOR = CB.CODCOBRADOR " & _
                  "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                  "AND C.CODCLIENTE = CL.CODCLIENTE " & _
                  "AND C.MONEDARECIBO = M.CODMONEDA " & _
                  "AND CL.CODZONA = Z.CODZONA " & _
                  "AND C.CODEMPRESA = " & empCodigo & " " & _
                  "AND (SELECT COUNT(CFC.CODCOBRANZA) FROM CAJAFACTURASCREDITO CFC " & _
                      "WHERE CFC.CODCOBRANZA = C.CODCOBRANZA) > 0"
            ' condiciones is appended before GROUP BY, so it must start with AND and may use the
            ' aliases C, S, CB, TC, M, CL and Z; an empty string adds nothing. orden only adds
            ' sort keys after the collector, so orden = "CODCOBRANZA" gives ORDER BY
            ' NUMCOBRADORORDEN, CODCOBRANZA. Because it follows GROUP BY, orden can only name
            ' grouped columns or output aliases.
            If orden.Trim <> "" Then
                sql = sql & condiciones & _
                      " GROUP BY C.CODCOBRANZA ORDER BY NUMCOBRADORORDEN, " & orden

            Else
                sql = sql & condiciones & " GROUP BY C.CODCOBRANZA ORDER BY NUMCOBRADORORDEN "
            End If
            ' Loads the XML file at direccion into ds. The Detalle and Cabecera tables used below
            ' must exist after this, because ds.Tables returns Nothing for a missing name and
            ' NewRow would then fail.
            ds.ReadXml(direccion)
            ' The main reader dr stays open for the whole loop, so the per-collection detail query
            ' runs on a second connection (sqlc1 with cmd1). A SqlConnection cannot run another
            ' command while one of its readers is open unless multiple active result sets are
            ' enabled.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            Try
                While dr.Read
                    ' Detail query for the current collection: seven SELECTs joined by UNION ALL,
                    ' each returning BAN and CAMPO0 to CAMPO8 with matching types. BAN 0 marks
                    ' payment lines from COBRANZAS with NUMFORCOBRO 'EFE', the banknote breakdown,
                    ' CHEQUERECIBIDO, DEPOSITORECIBIDO, TARJETA, NOTACREDITO and DEFINIDOS. BAN 1
                    ' marks FACTURAAFECTADA rows with their VENTAS document. Banknote rows put 0
                    ' in CAMPO5 and carry count, unit value and total as text, so three notes of
                    ' 100 give '3', '100.00' and '300.00'. CAMPO8 is the currency code plus '.',
                    ' or '' when MONEDA has no match.
                    sql = "SELECT 0 AS BAN, C.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, '' AS CAMPO2, '' AS CAMPO3, " & _
                          "'' AS CAMPO4, C.IMPORTECOBRO AS CAMPO5, C.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, " & _
                          "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " & _
                          "FROM COBRANZAS C, TIPOFORMACOBRO TFC " & _
                          "WHERE C.CODEMPRESA = " & empCodigo & " AND C.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          "AND TFC.NUMFORCOBRO = 'EFE' " & _
                          "AND C.CODCOBRANZA = " & dr("CODCOBRANZA") & " " & _
                          "UNION ALL " & _
                          " SELECT 0 AS BAN, C.CODCOBRANZA AS CAMPO0, RTRIM(B.DESBILLETE) AS CAMPO1, LTRIM(STR(DBDD.CANTIDAD, 10, 0)) AS CAMPO2, LTRIM(STR(DBDD.IMPORTE, 10, 2)) AS CAMPO3, " & _
                          "LTRIM(STR((DBDD.CANTIDAD * DBDD.IMPORTE), 10, 2)) AS CAMPO4, " & _
                          " 0 AS CAMPO5, C.COTIZACION1 AS CAMPO6, DBDD.CODMONEDA AS CAMPO7, " & _
                          " ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE " & _
                          "M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " & _
                          " FROM COBRANZAS C, TIPOFORMACOBRO TFC, " & _
                          " DESGLOSEBILLETE DB, DESGLOSEBILLETEDETALLE DBD, DESGLOSEBILLETEDET DBDD, BILLETES B " & _
                          " WHERE C.CODEMPRESA = " & empCodigo & " " & _
                          " AND C.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          " AND TFC.NUMFORCOBRO = 'EFE' " & _
                          " AND C.CODCOBRANZA = " & dr("CODCOBRANZA") & " " & _
                          " AND DB.CODCOBRANZA = C.CODCOBRANZA " & _
                          " AND DB.MON_CODMONEDA = C.MON_CODMONEDA " & _
                          " AND DB.CODFORCOBRO = C.CODFORCOBRO " & _
                          " AND DBD.CODDESGLOSE = DB.CODDESGLOSE " & _
                          " AND DBDD.CODDESGLOSE = DBD.CODDESGLOSE " & _
                          " AND DBDD.CODMONEDA= DBD.CODMONEDA " & _
                          " AND B.CODBILLETE = DBDD.CODBILLETE " & _
                          "UNION ALL  " & _
                          "SELECT  0 AS BAN, CR.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESBANCO) AS CAMPO2, RTRIM(CR.NUMCHEQUE) AS CAMPO3, " & _
                          "CONVERT(VARCHAR(10), CR.FECHAVCTO,103) AS CAMPO4, " & _
                          "CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " & _
                          "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " & _
                          "FROM CHEQUERECIBIDO CR, BANCO B, TIPOFORMACOBRO TFC " & _
                          "WHERE CR.CODEMPRESA = " & empCodigo & " " & _
                          "AND CR.CODBANCO = B.CODBANCO " & _
                          "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          "AND CR.CODCOBRANZA = " & dr("CODCOBRANZA") & " " & _
                          " UNION ALL " & _
                          " SELECT  0 AS BAN, CR.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, " & _
                          " RTRIM(B.DESBANCO) AS CAMPO2, RTRIM(CR.NUMDEPOSITO) AS CAMPO3, CONVERT(VARCHAR(10), CR.FECHAEMISION,103) AS CAMPO4, " & _
                          " CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " & _
                          " ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " & _
                          " FROM DEPOSITORECIBIDO CR, BANCO B, TIPOFORMACOBRO TFC " & _
                          "WHERE CR.CODEMPRESA = " & empCodigo & " " & _
                          "AND CR.CODBANCO = B.CODBANCO " & _
                          "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          "AND CR.CODCOBRANZA = " & dr("CODCOBRANZA") & " " & _
                          "UNION ALL " & _
                          "SELECT  0 AS BAN, CR.CODCOBRANZA AS CAMPO0,RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESTARJETA) AS CAMPO2, RTRIM(CR.NUMTARJETA) AS CAMPO3, '' AS CAMPO4, " & _
                          "CR.IMPORTE AS CAMPO5,  CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " & _
                          "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " & _
                          "FROM TARJETA CR, TIPOTARJETA B, TIPOFORMACOBRO TFC " & _
                          "WHERE B.CODEMPRESA = " & empCodigo & " " & _
                          "AND CR.CODTARJETA = B.CODTARJETA " & _
                          "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          "AND CR.CODCOBRANZA = " & dr("CODCOBRANZA") & " " & _
                          "UNION ALL " & _
                          "SELECT  0 AS BAN, CR.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, '' AS CAMPO2, RTRIM(CR.NUMNOTACREDITO) AS CAMPO3, '' AS CAMPO4, " & _
                          "CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " & _
                          "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " & _
                          "FROM NOTACREDITO CR,  TIPOFORMACOBRO TFC " & _
                          "WHERE TFC.CODEMPRESA = " & empCodigo & " " & _
                          "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          "AND CR.CODCOBRANZA = " & dr("CODCOBRANZA") & " " & _
                          "UNION ALL " & _
                          "SELECT 0 AS BAN, C.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(D.DESDEFINIDO) AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, " & _
                          "D.IMPORTE AS CAMPO5, C.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, " & _
                          "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " & _
                          "FROM COBRANZAS C, TIPOFORMACOBRO TFC, DEFINIDOS D " & _
                          "WHERE C.CODEMPRESA = " & empCodigo & " " & _
                          "AND C.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          "AND C.CODFORCOBRO = D.CODFORCOBRO " & _
                          "AND C.MON_CODMONEDA = D.CODMONEDA " & _
                          "AND C.CODCOBRANZA = D.CODCOBRANZA " & _
                          "AND C.CODCOBRANZA = " & dr("CODCOBRANZA") & " " & _
                          "UNION ALL " & _
                          "SELECT 1 AS BAN, C.CODCOBRANZA AS CAMPO0, RTRIM(TC.NUMTIPOCOMPRO) AS CAMPO1, CAST(RTRIM(V.NUMVENTA) AS VARCHAR(25)) AS CAMPO2, " & _
                          "'' AS CAMPO3, CONVERT(VARCHAR(10), V.FECHAVENTA,103) AS CAMPO4, " & _
                          "FA.IMPORTE  AS CAMPO5, V.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, " & _
                          "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " & _
                          "FROM  COBRANZAS C, TIPOCOMPROBANTE TC, FACTURAAFECTADA FA, VENTAS V " & _
                          "WHERE C.CODEMPRESA = " & empCodigo & " " & _
                          "AND C.CODCOBRANZA = FA.CODCOBRANZA " & _
                          "AND C.CODFORCOBRO = FA.CODFORCOBRO " & _
                          "AND FA.CODVENTA = V.CODVENTA " & _
                          "AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                          "AND FA.CODCOBRANZA = " & dr("CODCOBRANZA") & " "
                    ' Each collection gets its own reader dr1. It is closed at the end of the
                    ' iteration, before the next ExecuteReader on the same connection.
                    ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql
                    dr1 = cmd1.ExecuteReader()

                    Try
                        While dr1.Read
                            ' Each detail line becomes one Detalle row. The collection fields from
                            ' dr (collector, date, document, client, zone and amount) are repeated
                            ' on every row so the report can group on them.
                            row = ds.Tables("Detalle").NewRow
                            row("Campo7") = dr("NUMCOBRADOR")
                            row("Campo18") = dr("COBRADOR")
                            row("Campo13") = dr("FECHACREDITO")
                            row("Campo14") = dr("TIPOCREDITO")
                            row("Campo5") = dr("CODCOBRANZA")
                            row("Campo15") = dr("NROCREDITO")
                            row("Campo16") = dr("CLIENTE")
                            row("Campo17") = dr("ZONA")
                            ' When the receipt currency equals codMoneda, the amount is copied
                            ' unchanged. Otherwise the converted amount is divided by cotizacion
                            ' and rounded to CanDecimales: IMPORTERECIBO 100 with COTIZACION1MR 40
                            ' gives 4000, and with cotizacion 40 and 2 decimals that becomes
                            ' 100.00. Math.Round rounds midpoints to even by default, so a Decimal
                            ' 2.345 becomes 2.34.
                            If codMoneda = dr("CODMONEDA") Then
                                row("Numero5") = dr("IMPORTERECIBO")
                                row("Numero4") = dr("IMPORTERECIBO")
                            Else
                                row("Numero5") = Math.Round(dr("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                                row("Numero4") = Math.Round(dr("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                            End If
                            ' BAN decides which columns receive the line. BAN 0 fills the payment
                            ' columns: description, Campo2 and Campo3 text, date text, currency
                            ' code, and the amount in Numero1. BAN 1 fills the invoice columns:
                            ' document type, number, date, currency code, the amount in Numero2
                            ' and VENTAS.COTIZACION1 in Numero3. Any other value leaves both sets
                            ' empty.
                            Select Case dr1("BAN")
                                Case 0
                                    row("Campo1") = dr1("CAMPO1")
                                    row("Campo2") = dr1("CAMPO2")
                                    row("Campo3") = dr1("CAMPO3")
                                    row("Campo10") = dr1("CAMPO4")
                                    row("Campo11") = dr1("CAMPO8")
                                    row("Numero1") = dr1("CAMPO5")
                                Case 1
                                    row("Campo6") = dr1("CAMPO1")
                                    row("Campo8") = dr1("CAMPO2")
                                    row("Campo9") = dr1("CAMPO4")
                                    row("Campo12") = dr1("CAMPO8")
                                    row("Numero2") = dr1("CAMPO5")
                                    row("Numero3") = dr1("CAMPO6")
                            End Select
                            ds.Tables("Detalle").Rows.Add(row)
                        End While
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                    dr1.Close()
                End While
            Catch ex As Exception
                ' An error on the outer read, or on opening the detail reader, ends the loop.
                ' Finally closes dr, so the header row is still added below.
                MsgBox(ex.Message)
            Finally
                dr.Close()
            End Try

            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo7") = moneda_descripcion
            row("Campo2") = cliente_desde
            row("Campo16") = cliente_descripcion_desde
            row("Campo3") = cliente_hasta
            If cliente_hasta.Trim = "" Then
                row("Campo17") = "Todos"
            Else
                row("Campo17") = cliente_descripcion_hasta
            End If
            row("Campo4") = cobrador_desde
            row("Campo18") = cobrador_descripcion_desde
            row("Campo5") = cobrador_hasta

            If cobrador_hasta.Trim = "" Then
                row("Campo19") = "Todos"
            Else
                row("Campo19") = cobrador_descripcion_hasta
            End If
            row("Campo14") = fecha_desde
            If fecha_hasta.Trim = "" Then
                row("Campo6") = "Todos"
            Else
                row("Campo6") = fecha_hasta
            End If
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Errors outside the loop (loading the XML, running the main query, building the
            ' header) are only shown. Finally passes both connections to ser.Cerrar, and ds is
            ' returned in whatever state it reached.
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function

End Class
