Imports System.Data.SqlClient
Imports System.Math
Partial Public Class Informes

#Region "INFORMES - RECIBOS"
    '<nombreInfo>Rendicion de Cobranzas - Formas de Cobro</nombreInfo>
    '<tipoInfo>Recibos</tipoInfo>
    Public Function InfRendicionCobranzasFormaCobro(ByVal moneda_informe As Long, ByVal moneda_descripcion As String, ByVal cotizacion As Decimal, _
                                                 ByVal CanDecimales As Integer, ByVal cliente_desde As String, ByVal cliente_descripcion_desde As String, ByVal cliente_hasta As String, ByVal cliente_descripcion_hasta As String, _
                                                 ByVal cobrador_desde As String, ByVal cobrador_descripcion_desde As String, ByVal cobrador_hasta As String, ByVal cobrador_descripcion_hasta As String, ByVal fecha_desde As String, ByVal fecha_hasta As String, ByVal codMoneda As Long, _
                                                 Optional ByVal condiciones As String = "", Optional ByVal orden As String = "") As System.Data.DataSet
        ' Fills the same report tables as InfRendicionCobranzas, but summarized by collector and
        ' collection date. The main query yields one row per collector and FECHACOBRO, and for
        ' each of these the detail query lists that day's payment lines. Clear first empties the
        ' rows left in ds, and the Cabecera row is built from the filter parameters as in the
        ' per-collection report.
        ds.Clear()
        Try

            ' Grouped by C.CODCOBRADOR and C.FECHACOBRO, so amounts are summed over one
            ' collector's collections on one date. IMPORTERECIBO converts each IMPORTECOBRO into
            ' the receipt currency: 50 with COTIZACION1 40 and COTIZACION1MR 20 gives 100, while
            ' IMPORTERECIBOINFORME keeps 50 × 40 = 2000. CODMONEDA is MAX(MONEDARECIBO), so when a
            ' group mixes receipt currencies only the highest code is compared with codMoneda.
            ' FECHACREDITO is the date as dd/mm/yyyy (style 103), without the time.
            sql = "SELECT MAX(C.CODCOBRADOR) AS CODCOBRADOR, MAX(CB.NUMCOBRADOR) AS NUMCOBRADOR, " & _
                  "REPLICATE('0',10-LEN(MAX(CB.NUMCOBRADOR)))+LTRIM(RTRIM(MAX(CB.NUMCOBRADOR))) AS NUMCOBRADORORDEN, " & _
                  "MAX(RTRIM(CB.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(CB.DESCOBRADOR)) AS COBRADOR, MAX(CONVERT(VARCHAR(10), C.FECHACOBRO,103)) AS FECHACREDITO, " & _
                  "SUM(C.IMPORTECOBRO * C.COTIZACION1 / C.COTIZACION1MR) AS IMPORTERECIBO, SUM(C.IMPORTECOBRO * C.COTIZACION1) AS IMPORTERECIBOINFORME, " & _
                  "MAX(C.MONEDARECIBO) AS CODMONEDA " & _
                  "FROM COBRANZAS C, SUCURSAL S, COBRADOR CB, CLIENTES CL, ZONA Z " & _
                  "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & _
                  "AND C.CODCOBRADOR = CB.CODCOBRADOR AND C.CODCLIENTE = CL.CODCLIENTE " & _
                  "AND CL.CODZONA = Z.CODZONA " & _
                  "AND C.CODEMPRESA = " & empCodigo & " " & _
                  "AND (SELECT COUNT(CFC.CODCOBRANZA) FROM CAJAFACTURASCREDITO CFC WHERE CFC.CODCOBRANZA = C.CODCOBRANZA) > 0 "
            ' condiciones goes into the WHERE clause before GROUP BY, and orden adds sort keys
            ' after collector and date; both are SQL text. condiciones is also copied into the
            ' cobranzas filter below, so the detail sees the same collections.
            If orden.Trim <> "" Then
                sql = sql & condiciones & " GROUP BY C.CODCOBRADOR, C.FECHACOBRO ORDER BY NUMCOBRADORORDEN, C.FECHACOBRO, " & orden
            Else
                sql = sql & condiciones & " GROUP BY C.CODCOBRADOR, C.FECHACOBRO ORDER BY NUMCOBRADORORDEN, C.FECHACOBRO "
            End If
            ' The detail takes only the collections the query above selects, with the same conditions.
            Dim cobranzas As String = "AND C.CODCOBRANZA IN (SELECT C.CODCOBRANZA FROM COBRANZAS C, SUCURSAL S, COBRADOR CB, CLIENTES CL, ZONA Z " & _
                  "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CB.CODCOBRADOR AND C.CODCLIENTE = CL.CODCLIENTE AND CL.CODZONA = Z.CODZONA " & _
                  "AND (SELECT COUNT(CFC.CODCOBRANZA) FROM CAJAFACTURASCREDITO CFC WHERE CFC.CODCOBRANZA = C.CODCOBRANZA) > 0 " & condiciones & ") "

            ' Loads the report tables from the XML file at direccion into the cleared ds. Detalle
            ' and Cabecera must be present afterwards for the NewRow calls to work.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            ' dr holds the grouped rows open for the whole loop. Each detail query therefore runs
            ' on sqlc1 through cmd1, because by default one connection serves only one open reader
            ' at a time.
            dr = cmd.ExecuteReader
            Try
                While dr.Read()

                    ' Detail query for one collector and date: seven SELECTs joined by UNION ALL
                    ' and numbered by ORDEN 1 to 7. The final ORDER BY lists the 'EFE' lines,
                    ' banknotes, CHEQUERECIBIDO, TARJETA, NOTACREDITO, DEFINIDOS and
                    ' DEPOSITORECIBIDO in that order. The 'EFE' block is grouped by
                    ' TFC.CODFORCOBRO and sums IMPORTECOBRO. The banknote block is grouped by
                    ' B.CODBILLETE and sums quantities and totals, with CAMPO3 showing
                    ' MAX(DBDD.IMPORTE) as the unit value; two and three notes of 100 give '5',
                    ' '100.00' and '500.00'.
                    sql = "SELECT 1 AS ORDEN, 0 AS BAN, MAX(C.FECHACOBRO) AS CAMPO0, MAX(RTRIM(TFC.DESFORCOBRO)) AS CAMPO1, '' AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, " & _
                          "SUM(C.IMPORTECOBRO) AS CAMPO5, MAX(C.COTIZACION1) AS CAMPO6, MAX(C.CODMONEDA) AS CAMPO7, " & _
                          "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = MAX(C.CODMONEDA)), '') AS CAMPO8 " & _
                          "FROM COBRANZAS C, TIPOFORMACOBRO TFC " & _
                          "WHERE C.CODEMPRESA = " & empCodigo & " " & _
                          "AND C.CODFORCOBRO = TFC.CODFORCOBRO " & _
                          "AND TFC.NUMFORCOBRO = 'EFE' " & _
                          "AND C.FECHACOBRO = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) " & _
                          "AND C.CODCOBRADOR = " & dr("CODCOBRADOR") & " " & cobranzas & _
                          "GROUP BY TFC.CODFORCOBRO " & _
                          "UNION ALL " & _
                          " SELECT 2 AS ORDEN, 0 AS BAN, MAX(C.FECHACOBRO) AS CAMPO0, MAX(RTRIM(B.DESBILLETE)) AS CAMPO1, LTRIM(STR(SUM(DBDD.CANTIDAD), 10, 0)) AS CAMPO2, " & _
                          "LTRIM(STR(MAX(DBDD.IMPORTE), 20, 2)) AS CAMPO3, LTRIM(STR((SUM(DBDD.CANTIDAD * DBDD.IMPORTE)), 20, 2)) AS CAMPO4, "
                    ' Banknote rows set CAMPO5 to 0, so Numero1 receives 0 for them and only the
                    ' 'EFE' line carries the amount. CAMPO2 to CAMPO4 hold the count and values as
                    ' text, padded by STR to width 20 and trimmed by LTRIM.
                    sql = sql & " 0 AS CAMPO5, MAX(C.COTIZACION1) AS CAMPO6, MAX(DBDD.CODMONEDA) AS CAMPO7, "
                    sql = sql & " ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = MAX(C.CODMONEDA)), '') AS CAMPO8 "
                    sql = sql & " FROM COBRANZAS C, TIPOFORMACOBRO TFC, "
                    sql = sql & " DESGLOSEBILLETE DB, DESGLOSEBILLETEDETALLE DBD, DESGLOSEBILLETEDET DBDD, BILLETES B "
                    sql = sql & " WHERE C.CODEMPRESA = " & empCodigo & " "
                    sql = sql & " AND C.CODFORCOBRO = TFC.CODFORCOBRO "
                    sql = sql & " AND TFC.NUMFORCOBRO = 'EFE' "
                    ' Each block casts the dd/mm/yyyy text from dr back to DATETIME. SQL Server
                    ' reads that string under the session's date format, so it matches the
                    ' intended day only when that format is day-first. Only rows whose FECHACOBRO
                    ' has no time part equal the resulting midnight value.
                    sql = sql & " AND C.FECHACOBRO = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) "
                    ' cobranzas narrows the block to collections that also meet the main query's
                    ' conditions and have CAJAFACTURASCREDITO rows. It ends with a space so the
                    ' next AND can follow.
                    sql = sql & " AND C.CODCOBRADOR = " & dr("CODCOBRADOR") & " " & cobranzas
                    sql = sql & " AND DB.CODCOBRANZA = C.CODCOBRANZA "
                    sql = sql & " AND DB.MON_CODMONEDA = C.MON_CODMONEDA "
                    sql = sql & " AND DB.CODFORCOBRO = C.CODFORCOBRO "
                    sql = sql & " AND DBD.CODDESGLOSE = DB.CODDESGLOSE "
                    sql = sql & " AND DBDD.CODDESGLOSE = DBD.CODDESGLOSE "
                    sql = sql & " AND DBDD.CODMONEDA= DBD.CODMONEDA "
                    sql = sql & " AND B.CODBILLETE = DBDD.CODBILLETE "
                    sql = sql & " GROUP BY B.CODBILLETE "

                    sql = sql & "UNION ALL  "
                    ' Blocks 3 to 7 join COBRANZAS C to filter by date, collector and cobranzas.
                    ' Each also matches the collection's currency and CODFORCOBRO, so a document
                    ' is listed only under the collection record with the same currency and
                    ' CODFORCOBRO.
                    sql = sql & "SELECT 3 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESBANCO) AS CAMPO2, RTRIM(CR.NUMCHEQUE) AS CAMPO3, CONVERT(VARCHAR(10), CR.FECHAVCTO,103) AS CAMPO4, "
                    sql = sql & "CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, "
                    sql = sql & "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 "
                    sql = sql & "FROM CHEQUERECIBIDO CR, BANCO B, TIPOFORMACOBRO TFC, COBRANZAS C "
                    sql = sql & "WHERE CR.CODEMPRESA = " & empCodigo & " "
                    sql = sql & "AND CR.CODBANCO = B.CODBANCO "
                    sql = sql & "AND CR.CODFORCOBRO = TFC.CODFORCOBRO "
                    sql = sql & "AND C.CODCOBRANZA = CR.CODCOBRANZA "
                    sql = sql & "AND C.MON_CODMONEDA = CR.COB_CODMONEDA "
                    sql = sql & "AND C.CODFORCOBRO = CR.CODFORCOBRO "
                    sql = sql & "AND C.FECHACOBRO = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) "
                    sql = sql & "AND C.CODCOBRADOR = " & dr("CODCOBRADOR") & " " & cobranzas

                    sql = sql & "UNION ALL "
                    sql = sql & "SELECT 4 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0,RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESTARJETA) AS CAMPO2, RTRIM(CR.NUMTARJETA) AS CAMPO3, '' AS CAMPO4, "
                    sql = sql & "CR.IMPORTE AS CAMPO5,  CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, "
                    sql = sql & "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 "
                    sql = sql & "FROM TARJETA CR, TIPOTARJETA B, TIPOFORMACOBRO TFC, COBRANZAS C "
                    ' In this block the company filter is applied to TIPOTARJETA (B) rather than
                    ' to TARJETA; in the NOTACREDITO block it is applied to TIPOFORMACOBRO.
                    sql = sql & "WHERE B.CODEMPRESA = " & empCodigo & " "
                    sql = sql & "AND CR.CODTARJETA = B.CODTARJETA "
                    sql = sql & "AND CR.CODFORCOBRO = TFC.CODFORCOBRO "
                    sql = sql & "AND C.CODCOBRANZA = CR.CODCOBRANZA "
                    sql = sql & "AND C.MON_CODMONEDA = CR.CODMONEDA "
                    sql = sql & "AND C.CODFORCOBRO = CR.CODFORCOBRO "
                    sql = sql & "AND C.FECHACOBRO = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) "
                    sql = sql & "AND C.CODCOBRADOR = " & dr("CODCOBRADOR") & " " & cobranzas

                    sql = sql & "UNION ALL "
                    sql = sql & "SELECT 5 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, '' AS CAMPO2, RTRIM(CR.NUMNOTACREDITO) AS CAMPO3, '' AS CAMPO4, "
                    sql = sql & "CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, "
                    sql = sql & "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 "
                    sql = sql & "FROM NOTACREDITO CR,  TIPOFORMACOBRO TFC, COBRANZAS C "
                    sql = sql & "WHERE TFC.CODEMPRESA = " & empCodigo & " "
                    sql = sql & "AND CR.CODFORCOBRO = TFC.CODFORCOBRO "
                    sql = sql & "AND C.CODCOBRANZA = CR.CODCOBRANZA "
                    sql = sql & "AND C.MON_CODMONEDA = CR.CODMONEDA "
                    sql = sql & "AND C.CODFORCOBRO = CR.CODFORCOBRO "
                    sql = sql & "AND C.FECHACOBRO = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) "
                    sql = sql & "AND C.CODCOBRADOR = " & dr("CODCOBRADOR") & " " & cobranzas

                    sql = sql & "UNION ALL "
                    ' DEFINIDOS rows are tied to the collection by CODCOBRANZA, CODFORCOBRO and
                    ' currency. The rate and currency shown come from the collection, not from D.
                    sql = sql & "SELECT 6 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(D.DESDEFINIDO) AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, "
                    sql = sql & "D.IMPORTE AS CAMPO5, C.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, "
                    sql = sql & "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 "
                    sql = sql & "FROM COBRANZAS C, TIPOFORMACOBRO TFC, DEFINIDOS D "
                    sql = sql & "WHERE C.CODEMPRESA = " & empCodigo & " "
                    sql = sql & "AND C.CODFORCOBRO = TFC.CODFORCOBRO "
                    sql = sql & "AND C.CODFORCOBRO = D.CODFORCOBRO "
                    sql = sql & "AND C.MON_CODMONEDA = D.CODMONEDA "
                    sql = sql & "AND C.CODCOBRANZA = D.CODCOBRANZA "
                    sql = sql & "AND C.FECHACOBRO = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) "
                    sql = sql & "AND C.CODCOBRADOR = " & dr("CODCOBRADOR") & " " & cobranzas

                    sql = sql & " "
                    sql = sql & " UNION ALL "
                    sql = sql & " SELECT 7 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0, "
                    sql = sql & " RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESBANCO) AS CAMPO2, "
                    sql = sql & " RTRIM(CR.NUMDEPOSITO) AS CAMPO3, CONVERT(VARCHAR(10), CR.FECHAEMISION,103) AS CAMPO4, "
                    sql = sql & " CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, "
                    sql = sql & " ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 "
                    sql = sql & " FROM DEPOSITORECIBIDO CR, BANCO B, TIPOFORMACOBRO TFC, COBRANZAS C "
                    sql = sql & "WHERE CR.CODEMPRESA = " & empCodigo & " "
                    sql = sql & "AND CR.CODBANCO = B.CODBANCO "
                    sql = sql & "AND CR.CODFORCOBRO = TFC.CODFORCOBRO "
                    sql = sql & "AND C.CODCOBRANZA = CR.CODCOBRANZA "
                    sql = sql & "AND C.MON_CODMONEDA = CR.COB_CODMONEDA "
                    sql = sql & "AND C.CODFORCOBRO = CR.CODFORCOBRO "
                    sql = sql & "AND C.FECHACOBRO = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) "
                    sql = sql & "AND C.CODCOBRADOR = " & dr("CODCOBRADOR") & " " & cobranzas
                    sql = sql & " "
                    ' ORDER BY applies to the whole union. CAMPO0 is FECHACOBRO, which is equal on
                    ' every row here because of the date filter, so rows follow ORDEN, and rows
                    ' sharing an ORDEN come in no set order.
                    sql = sql & "ORDER BY CAMPO0, ORDEN"

                    ' dr1 is opened for each group and closed at the end of the iteration, before
                    ' the next ExecuteReader on sqlc1.
                    ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql

                    dr1 = cmd1.ExecuteReader
                    Try
                        While dr1.Read()

                            ' Each detail line becomes a Detalle row that carries only the
                            ' collector and date from dr; the client, zone and document columns
                            ' are not set here.
                            row = ds.Tables("Detalle").NewRow
                            row("Campo7") = dr("NUMCOBRADOR")
                            row("Campo18") = dr("COBRADOR")
                            row("Campo13") = dr("FECHACREDITO")
                            ' The group total is copied as is when the receipt currency equals
                            ' codMoneda. Otherwise IMPORTERECIBOINFORME is divided by cotizacion
                            ' and rounded to CanDecimales, midpoints to even, so 2000 at
                            ' cotizacion 40 gives 50. The same total repeats on every detail row
                            ' of the group.
                            If codMoneda = dr("CODMONEDA") Then
                                row("Numero5") = dr("IMPORTERECIBO")
                                row("Numero4") = dr("IMPORTERECIBO")
                            Else
                                row("Numero5") = Math.Round(dr("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                                row("Numero4") = Math.Round(dr("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                            End If

                            ' BAN 0 fills the payment columns and BAN 1 the invoice columns, using
                            ' the same column mapping as InfRendicionCobranzas.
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
                        ' An error in this group's detail is shown and ends that group only. dr1
                        ' is then closed and the next group is read.
                        MsgBox(ex.Message)
                    End Try
                    dr1.Close()
                End While
            Catch ex As Exception
                ' An error on the grouped reader ends the loop. Finally closes dr, and the header
                ' row is still built.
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
            ' Failures outside the loops are only shown. Finally passes both connections to
            ' ser.Cerrar, and ds is returned even if it is only partly filled.
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function

#End Region


End Class
