Imports BD
Partial Public Class Informes

    ''' <summary>
    ''' Fills the shared dataset ds with a customer statement as of fecha_hasta and returns it.
    ''' Detalle rows come from up to four stages run in order on one connection: sale installments
    ''' with their collections and notes, collection receipts, note installments with their
    ''' collections, and, when cheque is 1, received cheques. One Cabecera row then records the
    ''' filters. Errors inside the Try are shown with MsgBox and not rethrown, so the caller gets ds
    ''' back, possibly holding only the rows added before the failure.
    ''' </summary>
    Public Function InfExtractoCuentasClientesResumen(ByVal moneda_informe As String, ByVal moneda_descripcion As String, ByVal cotizacion As String,
                                                      ByVal tipo_desde As String, ByVal tipo_desde_descripcion As String,
                                                      ByVal tipo_hasta As String, ByVal tipo_hasta_descripcion As String,
                                                      ByVal clientes_desde As String, ByVal clientes_descripcion_desde As String,
                                                      ByVal clientes_hasta As String, ByVal clientes_descripcion_hasta As String,
                                                      ByVal vendedor_desde As String, ByVal vendedor_descripcion_desde As String,
                                                      ByVal vendedor_hasta As String, ByVal vendedor_descripcion_hasta As String,
                                                      ByVal fecha_hasta As String,
                                                      ByVal estado_cuenta As Long,
                                                      ByVal titulo As Long, ByVal cheque As Long,
                                                      ByVal canDecimales As Integer,
                                                      Optional ByVal condiciones As String = "",
                                                      Optional ByVal orden As String = "",
                                                      Optional ByVal desOrden As String = "",
                                                      Optional ByVal Ascendente As String = "") As DataSet
        ' Clear empties every table before ReadXml reloads the file named by direccion, so rows
        ' from an earlier call do not carry over. The loaded data must supply the Detalle and
        ' Cabecera tables with their Campo and Numero columns, or every NewRow below fails. These
        ' two lines and Abrir run before the Try, so a failure here reaches the caller directly
        ' and the Finally that closes the connection never runs.
        ds.Clear()
        ds.ReadXml(direccion)
        ' ser opens sqlc here and the outer Finally closes it through Cerrar. Every command below
        ' shares this one connection, so each reader has to be closed before the next
        ' ExecuteReader.
        ser = New ABD
        ser.Abrir(sqlc)
        Try
            Dim resto As String
            ' estado_cuenta 0 selects pending items only: resto keeps installments whose
            ' SALDOCUOTA is not zero, and any other value leaves resto empty so every installment
            ' is listed. resto ends in AND because it is spliced straight after WHERE. condiciones
            ' is inserted verbatim in every query after the date test, so it must start with AND,
            ' end with a space before the following keyword, and use only aliases that all the
            ' queries define, such as C, VN, TIP, Z, CI and D.
            If estado_cuenta = 0 Then
                resto = " F.SALDOCUOTA <> 0 AND "
            Else
                resto = ""
            End If
            ' First query, a UNION ALL of two branches over each sale installment in
            ' FACTURACOBRAR. This branch pairs each installment with the collections applied to it
            ' through FACTURAAFECTADA, and MAX over client and sale columns picks the single value
            ' in each group. Display dates use CONVERT style 103 (dd/mm/yyyy), while
            ' FECHAORDENVENTA and FECHAORDENCOBRO keep the raw dates so sorting follows real
            ' chronology. The INFORME columns multiply by the sale's COTIZACION1 so that the VB
            ' side only has to divide by cotizacion.
            sql = "SELECT MAX(C.CODCLIENTE) AS CODCLIENTE, MAX(RTRIM(C.NUMCLIENTE)) AS NUMCLIENTE, RTRIM(MAX(RTRIM(C.APELLIDO))" & _
                  " + ' ' + MAX(RTRIM(C.NOMBRE))) AS CLIENTE, ISNULL(MAX(RTRIM(C.DIRECCION)),'') AS DIRECCION, MAX(C.LIMCREDITO) AS LIMITECREDITO," & _
                  " ISNULL(MAX(RTRIM(C. TELEFONO)),'') AS TELEFONO, MAX(RTRIM(TIP.DESTIPOCLIENTE)) AS TIPOCLIENTE," & _
                  " MAX(RTRIM(D.NUMDEPARTAMENTO)) AS NUMDEPARTAMENTO, MAX(RTRIM(D.DESDEPARTAMENTO)) AS DESDEPARTAMENTO," & _
                  " MAX(V.FECHAVENTA) AS FECHAORDENVENTA, CONVERT(VARCHAR(10), MAX(V.FECHAVENTA), 103) AS FECHAVENTA, MAX(RTRIM(T.NUMTIPOCOMPRO)) AS NUMCOMPROBANTEVENTA," & _
                  " MAX(RTRIM(T.DESCOMPROBANTE)) AS DESCOMPROBANTEVENTA, MAX(RTRIM(V.NUMVENTA)) AS NUMEROVENTA, MAX(RTRIM(F.CODNUMEROCUOTA)) AS CUOTAVENTA, MAX(F.IMPORTECUOTA) AS IMPORTEVENTA," & _
                  " MAX(F.IMPORTECUOTA) * MAX(V.COTIZACION1) AS IMPORTEVENTAINFORME, MAX(F.SALDOCUOTA) AS SALDOVENTA, MAX(F.SALDOCUOTA) * MAX(V.COTIZACION1)" & _
                  " AS SALDOVENTAINFORME, MAX(V.CODMONEDA) AS CODMONEDAVENTA, MAX(RTRIM(M.NUMMONEDA)) AS MONEDAVENTA, CONVERT(VARCHAR(10), MAX(F.FECHAVCTO), 103) AS FECHAVTOVENTA," & _
                  " MAX(V.CODVENTA) AS CODVENTA, MAX(F.CODNUMEROCUOTA) AS NUMEROCUOTA, ISNULL(MAX(CB.FECHACOBRO), '') AS FECHAORDENCOBRO, ISNULL(MAX(CONVERT(VARCHAR(10), CB.FECHACOBRO, 103)), '') AS FECHACOBRO," & _
                  " ISNULL(MAX(RTRIM(TC.NUMTIPOCOMPRO)),'') AS NUMCOMPROBANTECOBRO," & _
                  " ISNULL(MAX(RTRIM(TC.DESCOMPROBANTE)),'') AS DESCOMPROBANTECOBRO," & _
                  " ISNULL(MAX(RTRIM(CB.NUMCOMPROBANTE)),'') AS NUMEROCOBRO," & _
                  " 0 AS CUOTACOBRO," & _
                  " ISNULL(SUM(CASE WHEN CB.CODCOBRANZA IS NOT NULL THEN FA.IMPORTE END), 0) AS IMPORTECOBRO," & _
                  " ISNULL(SUM(CASE WHEN CB.CODCOBRANZA IS NOT NULL THEN FA.IMPORTE END)* MAX(V.COTIZACION1),0)  AS IMPORTECOBROINFORME," & _
                  " 0 AS SALDOCOBRO, 0 AS SALDOCOBROINFORME," & _
                  " ISNULL(MAX(V.CODMONEDA),0) AS CODMONEDACOBRO," & _
                  " ISNULL(MAX(RTRIM(MO.NUMMONEDA)), '') AS MONEDACOBRO," & _
                  " '' AS FECHAVTOCOBRO" & _
                  " FROM VENTAS V" & _
                  " INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE" & _
                  " INNER JOIN VENDEDOR VN ON C.CODVENDEDOR = VN.CODVENDEDOR" & _
                  " INNER JOIN TIPOCLIENTE TIP ON C.CODTIPOCLIENTE = TIP.CODTIPOCLIENTE" & _
                  " INNER JOIN ZONA Z ON C.CODZONA = Z.CODZONA" & _
                  " INNER JOIN CIUDAD CI ON Z.CODCIUDAD = CI.CODCIUDAD" & _
                  " INNER JOIN DEPARTAMENTO D ON CI.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
                  " INNER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE" & _
                  " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA" & _
                  " INNER JOIN FACTURACOBRAR F ON V.CODVENTA = F.CODVENTA" & _
                  " LEFT OUTER JOIN FACTURAAFECTADA FA ON FA.CODVENTA = F.CODVENTA AND FA.CODNUMEROCUOTA = F.CODNUMEROCUOTA" & _
                  " LEFT OUTER JOIN COBRANZAS CB ON FA.CODCOBRANZA = CB.CODCOBRANZA AND FA.CODFORCOBRO = CB.CODFORCOBRO AND FA.CODMONEDA = CB.MON_CODMONEDA "

            ' This text lands right after the ON clause of the COBRANZAS join, so the TIPCOBRO
            ' test becomes part of the join, not of the WHERE. An installment with no matching
            ' collection still appears, with its collection columns turned into '' or 0 by ISNULL.
            ' Pending mode accepts TIPCOBRO 0 or 1; otherwise only 1 matches.
            If estado_cuenta = 0 Then
                sql = sql & "AND (CB.TIPCOBRO = 1 OR CB.TIPCOBRO = 0) "
            Else
                sql = sql & "AND CB.TIPCOBRO = 1 "
            End If
            ' The cutoff sits in that same ON clause, so collections dated after fecha_hasta fail
            ' to match and the installment shows as unpaid. Grouping gives one row per installment
            ' and applied collection: an installment paid by two receipts gives two rows, each
            ' repeating the sale amount and balance. The second branch pairs installments with
            ' promissory-note installments through PAGAREFACTURA; its WHERE test on P.FECHAEMISION
            ' drops installments with no note, since a NULL date never compares true. Column names
            ' come from the first SELECT, so this branch's IMPORTEIMPORTECOBRO reaches the reader
            ' as IMPORTECOBRO.
            sql = sql & "AND CB.FECHACOBRO <= " & "CAST(@fecha_hasta AS DATETIME)" & _
                  " LEFT OUTER JOIN TIPOCOMPROBANTE TC ON CB.CODCOMPROBANTE = TC.CODCOMPROBANTE" & _
                  " LEFT OUTER JOIN MONEDA MO ON CB.MONEDARECIBO = MO.CODMONEDA" & _
                  " WHERE " & resto & " V.CODEMPRESA = " & empCodigo & _
                  " AND V.FECHAVENTA <= CAST(@fecha_hasta AS DATETIME) " & condiciones & _
                  "GROUP BY C.CODCLIENTE, F.CODVENTA, F.CODNUMEROCUOTA, FA.CODCOBRANZA, FA.CODNUMEROCUOTA " & _
                  "UNION ALL " & _
                  "SELECT MAX(C.CODCLIENTE) AS CODCLIENTE, MAX(RTRIM(C.NUMCLIENTE)) AS NUMCLIENTE, RTRIM(MAX(RTRIM(C.APELLIDO))" & _
                  " + ' ' + MAX(RTRIM(C.NOMBRE))) AS CLIENTE, ISNULL(MAX(RTRIM(C.DIRECCION)),'') AS DIRECCION, MAX(C.LIMCREDITO) AS LIMITECREDITO," & _
                  " ISNULL(MAX(RTRIM(C. TELEFONO)),'') AS TELEFONO, MAX(RTRIM(TIP.DESTIPOCLIENTE)) AS TIPOCLIENTE," & _
                  " MAX(RTRIM(D.NUMDEPARTAMENTO)) AS NUMDEPARTAMENTO, MAX(RTRIM(D.DESDEPARTAMENTO)) AS DESDEPARTAMENTO," & _
                  " MAX(V.FECHAVENTA) AS FECHAORDENVENTA, CONVERT(VARCHAR(10), MAX(V.FECHAVENTA), 103) AS FECHAVENTA, MAX(RTRIM(T.NUMTIPOCOMPRO)) AS NUMCOMPROBANTEVENTA," & _
                  " MAX(RTRIM(T.DESCOMPROBANTE)) AS DESCOMPROBANTEVENTA, MAX(RTRIM(V.NUMVENTA)) AS NUMEROVENTA, MAX(RTRIM(F.CODNUMEROCUOTA)) AS CUOTAVENTA, MAX(F.IMPORTECUOTA) AS IMPORTEVENTA," & _
                  " MAX(F.IMPORTECUOTA) * MAX(V.COTIZACION1) AS IMPORTEVENTAINFORME, MAX(F.SALDOCUOTA) AS SALDOVENTA, MAX(F.SALDOCUOTA) * MAX(V.COTIZACION1)" & _
                  " AS SALDOVENTAINFORME, MAX(V.CODMONEDA) AS CODMONEDAVENTA, MAX(RTRIM(M.NUMMONEDA)) AS MONEDAVENTA, CONVERT(VARCHAR(10), MAX(F.FECHAVCTO), 103) AS FECHAVTOVENTA," & _
                  " MAX(V.CODVENTA) AS CODVENTA, MAX(F.CODNUMEROCUOTA) AS NUMEROCUOTA, ISNULL(MAX(P.FECHAEMISION), '') AS FECHAORDENCOBRO, ISNULL(CONVERT(VARCHAR(10), MAX(P.FECHAEMISION), 103), '') AS FECHACOBRO," & _
                  " ISNULL(MAX(RTRIM(TC.NUMTIPOCOMPRO)),'') AS NUMCOMPROBANTECOBRO," & _
                  " ISNULL(MAX(RTRIM(TC.DESCOMPROBANTE)),'') AS DESCOMPROBANTECOBRO," & _
                  " ISNULL(MAX(RTRIM(P.NUMPAGARE)), '') AS NUMEROCOBRO," & _
                  " ISNULL(MAX(PF.CODNUMEROCUOTA), 0) AS CUOTACOBRO," & _
                  " ISNULL(SUM(PF.IMPORTE), 0) AS IMPORTEIMPORTECOBRO," & _
                  " ISNULL(SUM(PF.IMPORTE) * MAX(V.COTIZACION1), 0) AS IMPORTECOBROINFORME," & _
                  " 0 AS SALDOCOBRO, 0 AS SALDOCOBROINFORME," & _
                  " ISNULL(MAX(V.CODMONEDA), 0) AS CODMONEDACOBRO," & _
                  " ISNULL(MAX(RTRIM (MO.NUMMONEDA)),'') AS MONEDACOBRO," & _
                  " ISNULL(CONVERT(VARCHAR(10), MAX(PC.FECVENCIMIENTO), 103), '') AS FECHAVTOCOBRO " & _
                  " FROM VENTAS V " & _
                  "INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE" & _
                  " INNER JOIN VENDEDOR VN ON C.CODVENDEDOR = VN.CODVENDEDOR" & _
                  " INNER JOIN TIPOCLIENTE TIP ON C.CODTIPOCLIENTE = TIP.CODTIPOCLIENTE" & _
                  " INNER JOIN ZONA Z ON C.CODZONA = Z.CODZONA" & _
                  " INNER JOIN CIUDAD CI ON Z.CODCIUDAD = CI.CODCIUDAD" & _
                  " INNER JOIN DEPARTAMENTO D ON CI.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
                  " INNER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE" & _
                  " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA" & _
                  " INNER JOIN FACTURACOBRAR F ON V.CODVENTA = F.CODVENTA" & _
                  " LEFT OUTER JOIN PAGAREFACTURA PF ON F.CODVENTA = PF.CODVENTA AND F.CODNUMEROCUOTA = PF.CODNUMEROCUOTA" & _
                  " LEFT OUTER JOIN PAGARECUOTAS PC ON PF.CODPAGARE = PC.CODPAGARE AND PF.NUMEROCUOTAPAGARE = PC.NUMEROCUOTA" & _
                  " LEFT OUTER JOIN PAGARE P ON PC.CODPAGARE = P.CODPAGARE" & _
                  " LEFT OUTER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE" & _
                  " LEFT OUTER JOIN MONEDA MO ON P.CODMONEDA = MO.CODMONEDA" & _
                  " WHERE " & resto & " V.CODEMPRESA = " & empCodigo & _
                  " AND V.FECHAVENTA <= CAST(@fecha_hasta AS DATETIME) " & _
                  "AND P.FECHAEMISION <= CAST(@fecha_hasta AS DATETIME) " & condiciones & _
                  "GROUP BY C.CODCLIENTE, F.CODVENTA, F.CODNUMEROCUOTA, PF.CODPAGARE, PF.CODNUMEROCUOTA " & _
                  "ORDER BY CLIENTE, FECHAORDENVENTA DESC, NUMEROVENTA, CUOTAVENTA, FECHAORDENCOBRO, NUMEROCOBRO " & Ascendente
            ' The single ORDER BY sorts the combined union by client, newest sale first, then sale
            ' number, installment, collection date and collection number. Ascendente is appended
            ' after NUMEROCOBRO, so text such as " DESC" changes only that last key.
            cmd = New SqlClient.SqlCommand(sql, sqlc)
            ' fecha_hasta travels as a parameter rather than spliced text, and If turns Nothing
            ' into an empty string. The server's CAST AS DATETIME must be able to read whatever
            ' string arrives; if it cannot, ExecuteReader throws, and the outermost Catch skips
            ' every later stage and the header row.
            cmd.Parameters.AddWithValue("@fecha_hasta", If(fecha_hasta, ""))
            dr = cmd.ExecuteReader
            Try
                ' Each reader row becomes one Detalle row. Campo4, Campo9 to Campo14 and Numero1
                ' to Numero3 hold the document side (a sale or note installment). Campo8, Campo16
                ' to Campo22 and Numero4 to Numero6 hold the collection side. The receipt and
                ' cheque stages below fill only their own groups.
                Do While dr.Read
                    row = ds.Tables("Detalle").NewRow
                    row.Item("Campo1") = dr.Item("NUMCLIENTE")
                    row.Item("Campo2") = dr.Item("CLIENTE")
                    row.Item("Campo3") = dr.Item("DIRECCION")
                    row.Item("Numero9") = dr.Item("LIMITECREDITO")
                    row.Item("Campo15") = dr.Item("TELEFONO")
                    row.Item("Campo5") = dr.Item("TIPOCLIENTE")
                    row.Item("Campo6") = dr.Item("NUMDEPARTAMENTO")
                    row.Item("Campo7") = dr.Item("DESDEPARTAMENTO")
                    row.Item("Campo4") = dr.Item("FECHAVENTA")
                    row.Item("Campo9") = dr.Item("NUMCOMPROBANTEVENTA")
                    row.Item("Campo10") = dr.Item("DESCOMPROBANTEVENTA")
                    row.Item("Campo11") = dr.Item("NUMEROVENTA")
                    row.Item("Campo12") = dr.Item("CUOTAVENTA")
                    row.Item("Numero1") = dr.Item("IMPORTEVENTA")
                    ' moneda_informe, a String, is compared with the boxed CODMONEDAVENTA through
                    ' late binding. When the sale is already in the report currency, amount and
                    ' balance are copied unchanged.
                    If moneda_informe = dr.Item("CODMONEDAVENTA") Then
                        row.Item("Numero2") = dr.Item("IMPORTEVENTA")
                        row.Item("Numero3") = dr.Item("SALDOVENTA")
                    Else
                        ' Otherwise the base-currency value is divided by cotizacion, a String
                        ' converted during the late-bound division, and rounded to canDecimales
                        ' places. Example: an installment of 100 at COTIZACION1 40 gives
                        ' IMPORTEVENTAINFORME 4000, and with cotizacion "20" Numero2 becomes 200.
                        row.Item("Numero2") = Math.Round(dr.Item("IMPORTEVENTAINFORME") / cotizacion, canDecimales)
                        row.Item("Numero3") = Math.Round(dr.Item("SALDOVENTAINFORME") / cotizacion, canDecimales)
                    End If
                    row.Item("Campo13") = dr.Item("MONEDAVENTA")
                    row.Item("Campo14") = dr.Item("FECHAVTOVENTA")
                    ' Numero10 tags the kind of row: 1 for document and collection rows, 2 for the
                    ' cheque rows added in the last stage.
                    row.Item("Numero10") = 1
                    row.Item("Campo8") = dr.Item("FECHACOBRO")
                    row.Item("Campo17") = dr.Item("NUMCOMPROBANTECOBRO")
                    row.Item("Campo18") = dr.Item("DESCOMPROBANTECOBRO")
                    row.Item("Campo19") = dr.Item("NUMEROCOBRO")
                    row.Item("Campo20") = dr.Item("CUOTACOBRO")
                    row.Item("Numero4") = dr.Item("IMPORTECOBRO")
                    ' Collection amounts follow the same rule, keyed on CODMONEDACOBRO. In this
                    ' query that column is the sale's own currency and IMPORTECOBROINFORME uses
                    ' the sale's rate, so collections convert exactly like their sale.
                    If moneda_informe = dr.Item("CODMONEDACOBRO") Then
                        row.Item("Numero5") = dr.Item("IMPORTECOBRO")
                        ' SALDOCOBRO is the literal 0 in this query, so Numero6 is 0 on this path.
                        row.Item("Numero6") = dr.Item("SALDOCOBRO")
                    Else
                        row.Item("Numero5") = Math.Round(dr.Item("IMPORTECOBROINFORME") / cotizacion, canDecimales)
                        row.Item("Numero6") = Math.Round(dr.Item("SALDOCOBROINFORME") / cotizacion, canDecimales)
                    End If
                    row.Item("Campo16") = dr.Item("MONEDACOBRO")
                    row.Item("Campo22") = dr.Item("FECHAVTOCOBRO")
                    row.Item("Numero10") = 1
                    ds.Tables("Detalle").Rows.Add(row)
                Loop
            Catch ex As Exception
                ' An error while reading ends this loop only. Rows already added stay in Detalle,
                ' the full exception text is shown, and execution moves on to the next stage.
                MsgBox(ex.ToString)
            Finally
                ' Closing in Finally frees the connection, which normally allows one open reader
                ' at a time, so the next ExecuteReader on sqlc can run.
                dr.Close()
            End Try

            ' This Try wraps every later query stage. A failure in any of them skips the remaining
            ' stages but still lets the header row be built.
            Try
                ' The second stage lists collection receipts with TIPCOBRO 0 on their own, one row
                ' per CODCOBRANZA. In pending mode only receipts with SALDORECIBO above zero are
                ' read.
                If estado_cuenta = 0 Then
                    ' Amount and balance are both the current SALDORECIBO, and the INFORME figures
                    ' multiply it by the receipt's own COTIZACION1MR rather than by a sale rate.
                    ' CUOTA and FECHAVTO are empty literals because a receipt has neither.
                    sql = "SELECT MAX(C.CODCLIENTE) AS CODCLIENTE, MAX(RTRIM(C.NUMCLIENTE)) AS NUMCLIENTE, RTRIM(MAX(RTRIM(C.APELLIDO))" & _
                            " + ' ' + MAX(RTRIM(C.NOMBRE))) AS CLIENTE, ISNULL(MAX(RTRIM(C.DIRECCION)),'') AS DIRECCION, MAX(C.LIMCREDITO) AS LIMITECREDITO," & _
                            " ISNULL(MAX(RTRIM(C. TELEFONO)),'') AS TELEFONO, MAX(RTRIM(TIP.DESTIPOCLIENTE)) AS TIPOCLIENTE," & _
                            " MAX(RTRIM(D.NUMDEPARTAMENTO)) AS NUMDEPARTAMENTO, MAX(RTRIM(D.DESDEPARTAMENTO)) AS DESDEPARTAMENTO," & _
                            " MAX(CB.FECHACOBRO) AS FECHAORDENCOBRO, MAX(CONVERT(VARCHAR(10), CB.FECHACOBRO, 103)) AS FECHAEMISION, MAX(RTRIM(T.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE," & _
                            " MAX(RTRIM(T.DESCOMPROBANTE)) AS DESCOMPROBANTE, MAX(RTRIM(CB.NUMCOMPROBANTE)) AS NUMERO, '' AS CUOTA," & _
                            " MAX(CB.SALDORECIBO) AS IMPORTE, MAX(CB.SALDORECIBO*CB.COTIZACION1MR) AS IMPORTEINFORME, MAX(CB.SALDORECIBO) AS SALDO, MAX(CB.SALDORECIBO*CB.COTIZACION1MR)" & _
                            " AS SALDOINFORME, MAX(CB.MONEDARECIBO) AS CODMONEDA, MAX(RTRIM (M.NUMMONEDA)) AS MONEDA, '' AS FECHAVTO" & _
                            " FROM COBRANZAS CB" & _
                            " INNER JOIN CLIENTES C ON CB.CODCLIENTE = C.CODCLIENTE" & _
                            " INNER JOIN VENDEDOR VN ON C.CODVENDEDOR = VN.CODVENDEDOR" & _
                            " INNER JOIN TIPOCLIENTE TIP ON C.CODTIPOCLIENTE = TIP.CODTIPOCLIENTE" & _
                            " INNER JOIN ZONA Z ON C.CODZONA = Z.CODZONA" & _
                            " INNER JOIN CIUDAD CI ON Z.CODCIUDAD = CI.CODCIUDAD" & _
                            " INNER JOIN DEPARTAMENTO D ON CI.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
                            " INNER JOIN MONEDA M ON CB.MONEDARECIBO = M.CODMONEDA" & _
                            " INNER JOIN TIPOCOMPROBANTE T ON CB.CODCOMPROBANTE = T.CODCOMPROBANTE" & _
                            " WHERE C.CODEMPRESA = " & empCodigo & _
                            "  AND CB.SALDORECIBO > 0 AND CB.TIPCOBRO = 0 AND CB.FECHACOBRO <= CAST(@fecha_hasta AS DATETIME) " & condiciones & _
                            "GROUP BY CB.CODCOBRANZA" & _
                            " ORDER BY CLIENTE, FECHAORDENCOBRO, NUMERO " & Ascendente
                    cmd = New SqlClient.SqlCommand(sql, sqlc)
                    cmd.Parameters.AddWithValue("@fecha_hasta", If(fecha_hasta, ""))
                    dr = cmd.ExecuteReader
                    Try
                        Do While dr.Read
                            row = ds.Tables("Detalle").NewRow
                            row.Item("Campo1") = dr.Item("NUMCLIENTE")
                            row.Item("Campo2") = dr.Item("CLIENTE")
                            row.Item("Campo3") = dr.Item("DIRECCION")
                            row.Item("Numero9") = dr.Item("LIMITECREDITO")
                            row.Item("Campo15") = dr.Item("TELEFONO")
                            row.Item("Campo5") = dr.Item("TIPOCLIENTE")
                            row.Item("Campo6") = dr.Item("NUMDEPARTAMENTO")
                            row.Item("Campo7") = dr.Item("DESDEPARTAMENTO")
                            ' Only collection-side columns are filled, so these rows appear with
                            ' blank document fields.
                            row.Item("Campo8") = dr.Item("FECHAEMISION")
                            row.Item("Campo17") = dr.Item("NUMCOMPROBANTE")
                            row.Item("Campo18") = dr.Item("DESCOMPROBANTE")
                            row.Item("Campo19") = dr.Item("NUMERO")
                            row.Item("Campo20") = dr.Item("CUOTA")
                            row.Item("Numero4") = dr.Item("IMPORTE")
                            If moneda_informe = dr.Item("CODMONEDA") Then
                                row.Item("Numero5") = dr.Item("IMPORTE")
                                row.Item("Numero6") = dr.Item("SALDO")
                            Else
                                ' Example: a remaining balance of 50 at COTIZACION1MR 40 gives
                                ' 2000, and with cotizacion "20" Numero5 and Numero6 both become
                                ' 100.
                                row.Item("Numero5") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                                row.Item("Numero6") = Math.Round(dr.Item("SALDOINFORME") / cotizacion, canDecimales)
                            End If
                            row.Item("Campo16") = dr.Item("MONEDA")
                            row.Item("Campo22") = dr.Item("FECHAVTO")
                            row.Item("Numero10") = 1
                            ds.Tables("Detalle").Rows.Add(row)
                        Loop
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    Finally
                        dr.Close()
                    End Try
                Else
                    ' Full-history mode shows every receipt dated up to fecha_hasta at its
                    ' original IMPORTERECIBO. Two correlated subqueries add APLICADA, the sum of
                    ' applications dated by the cutoff, once in receipt currency and once
                    ' converted with each application's COTIZACION1REC. ISNULL makes a receipt
                    ' with no applications count as 0.
                    sql = "SELECT MAX(C.CODCLIENTE) AS CODCLIENTE, MAX(RTRIM(C.NUMCLIENTE)) AS NUMCLIENTE, RTRIM(MAX(RTRIM(C.APELLIDO))" & _
                            " + ' ' + MAX(RTRIM(C.NOMBRE))) AS CLIENTE, ISNULL(MAX(RTRIM(C.DIRECCION)),'') AS DIRECCION, MAX(C.LIMCREDITO) AS LIMITECREDITO," & _
                            " ISNULL(MAX(RTRIM(C. TELEFONO)),'') AS TELEFONO, MAX(RTRIM(TIP.DESTIPOCLIENTE)) AS TIPOCLIENTE," & _
                            " MAX(RTRIM(D.NUMDEPARTAMENTO)) AS NUMDEPARTAMENTO, MAX(RTRIM(D.DESDEPARTAMENTO)) AS DESDEPARTAMENTO," & _
                            " MAX(CB.FECHACOBRO) AS FECHAORDENCOBRO, MAX(CONVERT(VARCHAR(10), CB.FECHACOBRO, 103)) AS FECHAEMISION, MAX(RTRIM(T.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE," & _
                            " MAX(RTRIM(T.DESCOMPROBANTE)) AS DESCOMPROBANTE, MAX(RTRIM(CB.NUMCOMPROBANTE)) AS NUMERO, '' AS CUOTA," & _
                            " MAX(CB.IMPORTERECIBO) AS IMPORTE, MAX(CB.IMPORTERECIBO*CB.COTIZACION1MR) AS IMPORTEINFORME, MAX(CB.IMPORTERECIBO) AS SALDO, MAX(CB.IMPORTERECIBO*CB.COTIZACION1MR)" & _
                            " AS SALDOINFORME, ISNULL((SELECT SUM(AP.IMPMONCOBRO) " & _
                            " FROM  APLICACIONRECIBO AP " & _
                            " WHERE  CB.CODCOBRANZA = AP.CODCOBRANZA " & _
                            " AND AP.FECHAAPLICACION <= CAST(@fecha_hasta AS DATETIME)),0) AS APLICADA, " & _
                            " ISNULL((SELECT SUM(AP.IMPMONCOBRO * AP.COTIZACION1REC) " & _
                            " FROM APLICACIONRECIBO AP WHERE  CB.CODCOBRANZA = AP.CODCOBRANZA " & _
                            " AND AP.FECHAAPLICACION <= CAST(@fecha_hasta AS DATETIME)),0) AS APLICADAINFORME," & _
                            " MAX(CB.MONEDARECIBO) AS CODMONEDA, MAX(RTRIM (M.NUMMONEDA)) AS MONEDA, '' AS FECHAVTO" & _
                            " FROM COBRANZAS CB" & _
                            " INNER JOIN CLIENTES C ON CB.CODCLIENTE = C.CODCLIENTE" & _
                            " INNER JOIN VENDEDOR VN ON C.CODVENDEDOR = VN.CODVENDEDOR" & _
                            " INNER JOIN TIPOCLIENTE TIP ON C.CODTIPOCLIENTE = TIP.CODTIPOCLIENTE" & _
                            " INNER JOIN ZONA Z ON C.CODZONA = Z.CODZONA" & _
                            " INNER JOIN CIUDAD CI ON Z.CODCIUDAD = CI.CODCIUDAD" & _
                            " INNER JOIN DEPARTAMENTO D ON CI.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
                            " INNER JOIN MONEDA M ON CB.MONEDARECIBO = M.CODMONEDA" & _
                            " INNER JOIN TIPOCOMPROBANTE T ON CB.CODCOMPROBANTE = T.CODCOMPROBANTE" & _
                            " WHERE C.CODEMPRESA = " & empCodigo & _
                            "  AND CB.TIPCOBRO = 0 AND CB.FECHACOBRO <= CAST(@fecha_hasta AS DATETIME) " & condiciones & _
                            "GROUP BY CB.CODCOBRANZA" & _
                            " ORDER BY CLIENTE, FECHAORDENCOBRO, NUMERO " & Ascendente

                    cmd = New SqlClient.SqlCommand(sql, sqlc)
                    cmd.Parameters.AddWithValue("@fecha_hasta", If(fecha_hasta, ""))
                    dr = cmd.ExecuteReader
                    Try
                        Do While dr.Read
                            row = ds.Tables("Detalle").NewRow
                            row.Item("Campo1") = dr.Item("NUMCLIENTE")
                            row.Item("Campo2") = dr.Item("CLIENTE")
                            row.Item("Campo3") = dr.Item("DIRECCION")
                            row.Item("Numero9") = dr.Item("LIMITECREDITO")
                            row.Item("Campo15") = dr.Item("TELEFONO")
                            row.Item("Campo5") = dr.Item("TIPOCLIENTE")
                            row.Item("Campo6") = dr.Item("NUMDEPARTAMENTO")
                            row.Item("Campo7") = dr.Item("DESDEPARTAMENTO")
                            row.Item("Campo8") = dr.Item("FECHAEMISION")
                            row.Item("Campo17") = dr.Item("NUMCOMPROBANTE")
                            row.Item("Campo18") = dr.Item("DESCOMPROBANTE")
                            row.Item("Campo19") = dr.Item("NUMERO")
                            row.Item("Campo20") = dr.Item("CUOTA")
                            row.Item("Numero4") = dr.Item("IMPORTE")
                            If moneda_informe = dr.Item("CODMONEDA") Then
                                row.Item("Numero5") = dr.Item("IMPORTE")
                                ' The balance as of the cutoff is the receipt amount less what was
                                ' applied by then. A receipt of 500 with 300 applied before
                                ' fecha_hasta shows 200, even if more was applied later.
                                row.Item("Numero6") = dr.Item("SALDO") - dr.Item("APLICADA")
                            Else
                                row.Item("Numero5") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                                ' Both terms are already in the base currency, the receipt at
                                ' COTIZACION1MR and each application at its own rate, so their
                                ' difference is divided once. Example: 500 at 40 gives 20000;
                                ' applications worth 12000 and cotizacion "20" give (20000 -
                                ' 12000) / 20 = 400.
                                row.Item("Numero6") = Math.Round((dr.Item("SALDOINFORME") - dr.Item("APLICADAINFORME")) / cotizacion, canDecimales)
                            End If
                            row.Item("Campo16") = dr.Item("MONEDA")
                            row.Item("Campo22") = dr.Item("FECHAVTO")
                            row.Item("Numero10") = 1
                            ds.Tables("Detalle").Rows.Add(row)
                        Loop
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    Finally
                        dr.Close()
                    End Try
                End If
                ' resto is reused for the note query: pending mode keeps only note installments
                ' whose PC.SALDO is not zero.
                If estado_cuenta = 0 Then
                    resto = " PC.SALDO <> 0 AND "
                Else
                    resto = ""
                End If
                ' The third stage covers promissory notes and their installments in PAGARECUOTAS,
                ' with collections applied through FACTURAAFECTADA2. As in the first query, the
                ' cutoff on COBRANZAS sits in the join's ON clause, so later collections leave
                ' empty collection columns instead of removing the installment. Grouping gives one
                ' row per note installment and collection. IMPORTECOBRO takes MAX of FA.IMPORTE
                ' within that group, and conversions use the note's COTIZACION1.
                sql = "SELECT MAX(C.CODCLIENTE) AS CODCLIENTE, MAX(RTRIM(C.NUMCLIENTE)) AS NUMCLIENTE, RTRIM(MAX(RTRIM(C.APELLIDO))" & _
                      " + ' ' + MAX(RTRIM(C.NOMBRE))) AS CLIENTE, ISNULL(MAX(RTRIM(C.DIRECCION)),'') AS DIRECCION, MAX(C.LIMCREDITO) AS LIMITECREDITO," & _
                      " ISNULL(MAX(RTRIM(C. TELEFONO)),'') AS TELEFONO, MAX(RTRIM(TIP.DESTIPOCLIENTE)) AS TIPOCLIENTE," & _
                      " MAX(RTRIM(D.NUMDEPARTAMENTO)) AS NUMDEPARTAMENTO, MAX(RTRIM(D.DESDEPARTAMENTO)) AS DESDEPARTAMENTO," & _
                      " ISNULL(MAX(P.FECHAEMISION), '') AS FECHAORDENPAGARE, ISNULL(CONVERT(VARCHAR(10), MAX(P.FECHAEMISION), 103),'') AS FECHAPAGARE," & _
                      " ISNULL(MAX(RTRIM(T.NUMTIPOCOMPRO)), '') AS NUMCOMPROBANTEPAGARE," & _
                      " ISNULL(MAX(RTRIM(T.DESCOMPROBANTE)), '') AS DESCOMPROBANTEPAGARE, ISNULL(MAX(RTRIM(P.NUMPAGARE)), '') " & _
                      " AS NUMEROPAGARE, ISNULL(MAX(PC.NUMEROCUOTA), 0) AS CUOTAPAGARE," & _
                      " ISNULL(MAX(PC.IMPORTE), 0) AS IMPORTEPAGARE," & _
                      " ISNULL(MAX(PC.IMPORTE) * MAX(P.COTIZACION1), 0) AS IMPORTEPAGAREINFORME," & _
                      " ISNULL(MAX(PC.SALDO), 0) AS SALDOPAGARE," & _
                      " ISNULL(MAX(PC.SALDO * P.COTIZACION1), 0) AS SALDOPAGAREINFORME, ISNULL(MAX(P.CODMONEDA), 0) " & _
                      " AS CODMONEDAPAGARE, ISNULL(MAX(RTRIM(M.NUMMONEDA)), '') " & _
                      " AS MONEDAPAGARE, ISNULL(MAX(P.FECHAVCTO), '') AS FECHAVTOPAGARE," & _
                      " ISNULL(MAX(P.CODPAGARE), 0) AS CODPAGARE, ISNULL(MAX(CB.FECHACOBRO), '') AS FECHAORDENCOBRO, ISNULL(CONVERT(VARCHAR(10), MAX(CB.FECHACOBRO), 103),'') AS FECHACOBRO," & _
                      " ISNULL(MAX(RTRIM(TC.NUMTIPOCOMPRO)), '') AS NUMCOMPROBANTECOBRO, ISNULL(MAX(RTRIM(TC.DESCOMPROBANTE)), '')" & _
                      " AS DESCOMPROBANTECOBRO, ISNULL(MAX(RTRIM(CB.NUMCOMPROBANTE)), '') " & _
                      " AS NUMEROCOBRO, 0 AS CUOTACOBRO, ISNULL(MAX(CASE WHEN CB.CODCOBRANZA IS NOT NULL THEN FA.IMPORTE END), 0) AS IMPORTECOBRO," & _
                      " ISNULL(MAX(CASE WHEN CB.CODCOBRANZA IS NOT NULL THEN FA.IMPORTE END) * MAX(P.COTIZACION1), 0) AS IMPORTECOBROINFORME," & _
                      " 0 AS SALDOCOBRO, 0 AS SALDOCOBROINFORME, ISNULL(MAX(CB.MONEDARECIBO), 0)" & _
                      " AS CODMONEDACOBRO, ISNULL(MAX(RTRIM(MO.NUMMONEDA)), '') AS MONEDACOBRO," & _
                      " CONVERT(VARCHAR(10), MAX(PC.FECVENCIMIENTO), 103) AS FECHAVTOCOBRO" & _
                      " FROM PAGARE P" & _
                      " INNER JOIN CLIENTES C ON P.CODCLIENTE = C.CODCLIENTE" & _
                      " INNER JOIN VENDEDOR VN ON C.CODVENDEDOR = VN.CODVENDEDOR" & _
                      " INNER JOIN TIPOCLIENTE TIP ON C.CODTIPOCLIENTE = TIP.CODTIPOCLIENTE" & _
                      " INNER JOIN ZONA Z ON C.CODZONA = Z.CODZONA" & _
                      " INNER JOIN CIUDAD CI ON Z.CODCIUDAD = CI.CODCIUDAD" & _
                      " INNER JOIN DEPARTAMENTO D ON CI.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
                      " INNER JOIN TIPOCOMPROBANTE T ON P.CODCOMPROBANTE = T.CODCOMPROBANTE" & _
                      " INNER JOIN MONEDA M ON P.CODMONEDA = M.CODMONEDA" & _
                      " INNER JOIN PAGARECUOTAS PC ON P.CODPAGARE = PC.CODPAGARE" & _
                      " LEFT OUTER JOIN FACTURAAFECTADA2 FA ON PC.CODPAGARE = FA.CODPAGARE AND PC.NUMEROCUOTA = FA.NUMEROCUOTA" & _
                      " LEFT OUTER JOIN COBRANZAS CB ON FA.CODCOBRANZA = CB.CODCOBRANZA AND FA.CODFORCOBRO = CB.CODFORCOBRO" & _
                      " AND FA.CODMONEDA = CB.MON_CODMONEDA AND CB.FECHACOBRO <= CAST(@fecha_hasta AS DATETIME)" & _
                      " LEFT OUTER JOIN TIPOCOMPROBANTE TC ON CB.CODCOMPROBANTE = TC.CODCOMPROBANTE" & _
                      " LEFT OUTER JOIN MONEDA MO ON CB.MONEDARECIBO = MO.CODMONEDA" & _
                      " WHERE " & resto & " C.CODEMPRESA = " & empCodigo & _
                      " AND P.FECHAEMISION <= CAST(@fecha_hasta AS DATETIME) " & condiciones & _
                      "GROUP BY P.CODCLIENTE, PC.CODPAGARE, PC.NUMEROCUOTA, FA.CODCOBRANZA, FA.NUMEROCUOTA " & _
                      "ORDER BY CLIENTE, FECHAORDENPAGARE, NUMEROPAGARE, CUOTAPAGARE, FECHAORDENCOBRO, NUMEROCOBRO " & Ascendente

                cmd = New SqlClient.SqlCommand(sql, sqlc)
                cmd.Parameters.AddWithValue("@fecha_hasta", If(fecha_hasta, ""))
                dr = cmd.ExecuteReader
                Try
                    Do While dr.Read
                        row = ds.Tables("Detalle").NewRow
                        row.Item("Campo1") = dr.Item("NUMCLIENTE")
                        row.Item("Campo2") = dr.Item("CLIENTE")
                        row.Item("Campo3") = dr.Item("DIRECCION")
                        row.Item("Numero9") = dr.Item("LIMITECREDITO")
                        row.Item("Campo15") = dr.Item("TELEFONO")
                        row.Item("Campo5") = dr.Item("TIPOCLIENTE")
                        row.Item("Campo6") = dr.Item("NUMDEPARTAMENTO")
                        row.Item("Campo7") = dr.Item("DESDEPARTAMENTO")
                        ' Note data goes into the same document-side columns used for sales, so
                        ' notes and sales share one layout in Detalle.
                        row.Item("Campo4") = dr.Item("FECHAPAGARE")
                        row.Item("Campo9") = dr.Item("NUMCOMPROBANTEPAGARE")
                        row.Item("Campo10") = dr.Item("DESCOMPROBANTEPAGARE")
                        row.Item("Campo11") = dr.Item("NUMEROPAGARE")
                        row.Item("Campo12") = dr.Item("CUOTAPAGARE")
                        row.Item("Numero1") = dr.Item("IMPORTEPAGARE")
                        ' The same currency rule as for sales, keyed on the note's P.CODMONEDA.
                        If moneda_informe = dr.Item("CODMONEDAPAGARE") Then
                            row.Item("Numero2") = dr.Item("IMPORTEPAGARE")
                            row.Item("Numero3") = dr.Item("SALDOPAGARE")
                        Else
                            row.Item("Numero2") = Math.Round(dr.Item("IMPORTEPAGAREINFORME") / cotizacion, canDecimales)
                            row.Item("Numero3") = Math.Round(dr.Item("SALDOPAGAREINFORME") / cotizacion, canDecimales)
                        End If
                        row.Item("Campo13") = dr.Item("MONEDAPAGARE")
                        row.Item("Campo14") = dr.Item("FECHAVTOPAGARE")
                        row.Item("Numero10") = 1
                        row.Item("Campo8") = dr.Item("FECHACOBRO")
                        row.Item("Campo17") = dr.Item("NUMCOMPROBANTECOBRO")
                        row.Item("Campo18") = dr.Item("DESCOMPROBANTECOBRO")
                        row.Item("Campo19") = dr.Item("NUMEROCOBRO")
                        row.Item("Campo20") = dr.Item("CUOTACOBRO")
                        row.Item("Numero4") = dr.Item("IMPORTECOBRO")
                        ' Here CODMONEDACOBRO is the receipt's MONEDARECIBO, while
                        ' IMPORTECOBROINFORME was scaled by the note's COTIZACION1.
                        If moneda_informe = dr.Item("CODMONEDACOBRO") Then
                            row.Item("Numero5") = dr.Item("IMPORTECOBRO")
                            row.Item("Numero6") = dr.Item("SALDOCOBRO")
                        Else
                            row.Item("Numero5") = Math.Round(dr.Item("IMPORTECOBROINFORME") / cotizacion, canDecimales)
                            row.Item("Numero6") = Math.Round(dr.Item("SALDOCOBROINFORME") / cotizacion, canDecimales)
                        End If
                        row.Item("Campo16") = dr.Item("MONEDACOBRO")
                        row.Item("Campo22") = dr.Item("FECHAVTOCOBRO")
                        row.Item("Numero10") = 1
                        ds.Tables("Detalle").Rows.Add(row)
                    Loop
                Catch ex As Exception
                    MsgBox(ex.ToString)
                Finally
                    dr.Close()
                End Try

                ' The fourth stage runs only when cheque is exactly 1. It reads received cheques
                ' from CHEQUERECIBIDO, tied to their collection, client, bank, currency and state
                ' through comma joins in the WHERE. NUMCOMPROBANTE and DESCOMPROBANTE come from
                ' scalar subqueries, and ISNULL turns a missing voucher type into ''.
                If cheque = 1 Then
                    ' Cheques are not grouped, so each matching cheque yields one row. The last
                    ' filter keeps a cheque when its state number is not '0' or when
                    ' DBO.FN_VENCIMIENTO_CHEQUE of its due date is after fecha_hasta. This query
                    ' ignores Ascendente and sorts by client, due date and receipt number.
                    sql = "SELECT C.CODCLIENTE AS CODCLIENTE, RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)" & _
                            " + ' ' + RTRIM(C.NOMBRE)) AS CLIENTE, ISNULL(RTRIM(C.DIRECCION),'') AS DIRECCION, C.LIMCREDITO AS LIMITECREDITO," & _
                            " ISNULL(RTRIM(C. TELEFONO),'') AS TELEFONO, RTRIM(TIP.DESTIPOCLIENTE) AS TIPOCLIENTE," & _
                            " RTRIM(D.NUMDEPARTAMENTO) AS NUMDEPARTAMENTO, RTRIM(D.DESDEPARTAMENTO) AS DESDEPARTAMENTO," & _
                            " CR.FECHAVCTO AS FECHAORDEN, CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS FECHAVTO, ISNULL((SELECT RTRIM(T.NUMTIPOCOMPRO)" & _
                            " FROM TIPOCOMPROBANTE T WHERE T.CODCOMPROBANTE = CB.CODCOMPROBANTE),'') " & _
                            " AS NUMCOMPROBANTE, ISNULL((SELECT RTRIM(T.DESCOMPROBANTE) FROM" & _
                            " TIPOCOMPROBANTE T WHERE T.CODCOMPROBANTE = CB.CODCOMPROBANTE),'')" & _
                            " AS DESCOMPROBANTE, " & _
                            " ISNULL(RTRIM(CB.NUMCOMPROBANTE),'') AS NUMERO, CR.IMPORTE AS IMPORTE, (CR.IMPORTE*CR.COTIZACION1) AS IMPORTEINFORME," & _
                            " CR.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA," & _
                            " RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO) AS BANCO," & _
                            " RTRIM(CR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(E.NUMESTADO) AS NUMESTADO, RTRIM(E.DESESTADO) AS ESTADO" & _
                            " FROM CLIENTES C, TIPOCLIENTE TIP, DEPARTAMENTO D, CIUDAD CI, ZONA Z, COBRANZAS CB, CHEQUERECIBIDO CR," & _
                            " BANCO B, MONEDA M, ESTADOCHEQUE E, VENDEDOR VN" & _
                            " WHERE C.CODTIPOCLIENTE = TIP.CODTIPOCLIENTE" & _
                            " AND C.CODVENDEDOR = VN.CODVENDEDOR" & _
                            " AND C.CODZONA = Z.CODZONA" & _
                            " AND Z.CODCIUDAD = CI.CODCIUDAD AND CI.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
                            " AND C.CODEMPRESA = " & empCodigo & _
                            " AND CB.CODCLIENTE = C.CODCLIENTE AND CB.CODFORCOBRO = CR.CODFORCOBRO" & _
                            " AND CB.MON_CODMONEDA = CR.COB_CODMONEDA AND CB.CODCOBRANZA = CR.CODCOBRANZA" & _
                            " AND CR.CODESTADO = E.CODESTADO AND CR.CODBANCO = B.CODBANCO AND CR.CODMONEDA = M.CODMONEDA " & _
                            condiciones & _
                            "AND (E.NUMESTADO <> '0' " & _
                            "OR DBO.FN_VENCIMIENTO_CHEQUE(CR.FECHAVCTO)  > CAST(@fecha_hasta AS DATETIME))" & _
                            " ORDER BY CLIENTE, FECHAORDEN, NUMERO"
                    cmd = New SqlClient.SqlCommand(sql, sqlc)
                    cmd.Parameters.AddWithValue("@fecha_hasta", If(fecha_hasta, ""))
                    dr = cmd.ExecuteReader
                    Try
                        Do While dr.Read
                            row = ds.Tables("Detalle").NewRow
                            row.Item("Campo1") = dr.Item("NUMCLIENTE")
                            row.Item("Campo2") = dr.Item("CLIENTE")
                            row.Item("Campo3") = dr.Item("DIRECCION")
                            row.Item("Numero9") = dr.Item("LIMITECREDITO")
                            row.Item("Campo15") = dr.Item("TELEFONO")
                            row.Item("Campo5") = dr.Item("TIPOCLIENTE")
                            row.Item("Campo6") = dr.Item("NUMDEPARTAMENTO")
                            row.Item("Campo7") = dr.Item("DESDEPARTAMENTO")
                            row.Item("Campo23") = dr.Item("FECHAVTO")
                            row.Item("Campo24") = dr.Item("NUMCOMPROBANTE")
                            row.Item("Campo25") = dr.Item("DESCOMPROBANTE")
                            row.Item("Campo26") = dr.Item("NUMERO")
                            row.Item("Numero7") = dr.Item("IMPORTE")
                            ' Converted amounts use the cheque's own COTIZACION1 through
                            ' IMPORTEINFORME, and cheques have no balance column.
                            If moneda_informe = dr.Item("CODMONEDA") Then
                                row.Item("Numero8") = dr.Item("IMPORTE")
                            Else : row.Item("Numero8") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                            End If
                            row.Item("Campo27") = dr.Item("NUMMONEDA")
                            row.Item("Campo28") = dr.Item("BANCO")
                            row.Item("Campo29") = dr.Item("NUMCHEQUE")
                            row.Item("Campo30") = dr.Item("ESTADO")
                            row.Item("Numero10") = 2
                            ds.Tables("Detalle").Rows.Add(row)
                        Loop
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                    ' The Catch above swallows loop errors, so this Close is still reached when
                    ' reading fails.
                    dr.Close()
                End If
            Catch ex As Exception
                ' Only the message is shown. ds keeps the rows added so far, and execution
                ' continues with the header.
                MsgBox(ex.Message)
            Finally
            End Try
            ' Cabecera gets one row per call, built even when stages above failed. Campo28 and
            ' Campo29 hold the description and number of the report currency, read from MONEDA
            ' through funcion.Descripcion_Tabla for this company.
            row = ds.Tables("Cabecera").NewRow()
            row.Item("Campo28") = funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda_informe, empCodigo)
            row.Item("Campo29") = funcion.Descripcion_Tabla("NUMMONEDA", "MONEDA", "CODMONEDA", moneda_informe, empCodigo)

            ' titulo 1 prints the company name from empDescripcion; any other value leaves the
            ' title empty.
            If titulo = 1 Then
                row.Item("Campo1") = empDescripcion
            Else
                row.Item("Campo1") = ""
            End If
            ' Range codes and descriptions are copied as given, for display in the header.
            row.Item("Campo2") = clientes_desde
            row.Item("Campo3") = clientes_descripcion_desde
            row.Item("Campo4") = clientes_hasta
            row.Item("Campo5") = clientes_descripcion_hasta
            row.Item("Campo13") = vendedor_desde
            row.Item("Campo14") = vendedor_descripcion_desde
            row.Item("Campo15") = vendedor_hasta
            row.Item("Campo16") = vendedor_descripcion_hasta
            ' fecha_hasta is stored as the caller's string, without reformatting.
            row.Item("Campo6") = fecha_hasta
            If estado_cuenta = 1 Then
                row.Item("Campo7") = "TODOS"
            Else
                row.Item("Campo7") = "PENDIENTES"
            End If
            ' cheque 1 prints CON CHEQUE, the same value that enabled the cheque stage; anything
            ' else prints SIN CHEQUE.
            If cheque = 1 Then
                row.Item("Campo8") = "CON CHEQUE"
            Else
                row.Item("Campo8") = "SIN CHEQUE"
            End If
            row.Item("Campo9") = tipo_desde
            row.Item("Campo10") = tipo_desde_descripcion
            row.Item("Campo11") = tipo_hasta
            row.Item("Campo12") = tipo_hasta_descripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Cerrar runs whether or not the Try failed, so the connection opened before it is
            ' released before returning.
            ser.Cerrar(sqlc)
        End Try
        ' The shared ds instance itself is returned, and the next call will clear and reload it.
        Return ds
    End Function

End Class
