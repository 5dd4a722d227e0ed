Imports BD.Funciones
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class Informes

    ''' <summary>
    ''' Builds the cash collection sheet from one UNION ALL query. Each result row is copied into
    ''' Detalle with an amount in the requested currency, then one Cabecera row repeats the filters.
    ''' ORDEN 1 rows are single received cheques on TIPOINGRESO 0 income. ORDEN 2 rows sum every
    ''' other collection type per income date, cash register, type and currency. condicionesIngreso
    ''' is pasted verbatim after the company filter and is followed directly by UNION ALL or GROUP
    ''' BY, so a non-empty value must continue the WHERE clause and end with a space.
    ''' </summary>
    Public Function infPlanillaRecaudacionCaja(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, _
                                               ByVal codMoneda As Int64, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Int32, _
                                               ByVal tipo As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String) As DataSet
        ' Clear removes only rows, so data from an earlier report built on the same ds does not
        ' mix into this one.
        ds.Clear()
        ' In the cheque branch, COMPROBANTE is the sale number when the income settles one sale,
        ' otherwise 'lowest - highest': sales 1201 and 1205 give '1201 - 1205'. With no linked
        ' sale it is NULL. The totals branch subtracts change only on 'EFE' lines, so 150 cash
        ' with VUELTO 50 gives IMPORTE 100. Its COUNT subquery matches cheques by collection type
        ' alone, not by income, so a type leaves this branch once any cheque exists under it.
        sql = "/*FACTURAS CONTADO COBRADAS EN CAJA*/ " & _
                 " SELECT CAST(I.FECINGRESO AS DATETIME) AS FECHAORDEN, " & _
                 "CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHA, " & _
                 "RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                 "1 AS MOVIMIENTO, " & _
                 "1 AS ORDEN, " & _
                 "'INGRESOS POR FACTURAS COBRADAS' AS TITULO, " & _
                 "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, " & _
                 "RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, " & _
                 "/*COMPROBANTE*/ CASE (SELECT COUNT(CFC.CODINGRESO) FROM CAJAFACTURASCOBRADAS CFC WHERE CFC.CODINGRESO = I.CODINGRESO) WHEN 1 THEN (SELECT CAST(V.NUMVENTA AS VARCHAR(15)) FROM CAJAFACTURASCOBRADAS CFC, VENTAS V WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND CFC.CODINGRESO = I.CODINGRESO) ELSE (SELECT CAST(MIN(V.NUMVENTA) AS VARCHAR(15)) + ' - ' + CAST(MAX(V.NUMVENTA) AS VARCHAR(15)) FROM CAJAFACTURASCOBRADAS CFC, VENTAS V WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND CFC.CODINGRESO = I.CODINGRESO GROUP BY CFC.CODINGRESO) END AS COMPROBANTE, " & _
                 "/*COMPROBANTE*/ RTRIM(CH.NUMCHEQUE) AS NUMCHEQUE, " & _
                 "RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
                 "RTRIM(B.DESBANCO) AS DESBANCO, " & _
                 "(SELECT MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE FROM CAJAFACTURASCOBRADAS CFC, VENTAS V, CLIENTES CL WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND V.CODCLIENTE = CL.CODCLIENTE AND CFC.CODINGRESO = I.CODINGRESO) AS NUMCLIENTE, " & _
                 "(SELECT MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE FROM CAJAFACTURASCOBRADAS CFC, VENTAS V, CLIENTES CL WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND V.CODCLIENTE = CL.CODCLIENTE AND CFC.CODINGRESO = I.CODINGRESO) AS CLIENTE, " & _
                 "M.CODMONEDA AS CODMONEDA, " & _
                 "RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                 "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                 "CH.COTIZACION1 AS COTIZACION1, " & _
                 "CH.IMPORTE AS IMPORTE, " & _
                 "(CH.IMPORTE * CH.COTIZACION1) AS IMPORTEINFORME, " & _
                 "(SELECT MAX(RTRIM(VE.NUMVENDEDOR)) AS VENDEDOR FROM CAJAFACTURASCOBRADAS CFC, VENTAS V, VENDEDOR VE WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND V.CODVENDEDOR = VE.CODVENDEDOR AND CFC.CODINGRESO = I.CODINGRESO) AS VENDEDOR, " & _
                 "CONVERT(VARCHAR(10), CH.FECHAVCTO, 103) AS VENCIMIENTO " & _
                "FROM CAJAINGRESOS I, CAJA C, MONEDA M, CAJAFORMACOBRO CF, TIPOFORMACOBRO TF, CAJACHEQUESRECIBIDOS CH,BANCO B " & _
                "WHERE I.NUMCAJA = C.NUMCAJA " & _
                "AND I.CODINGRESO = CF.CODINGRESO " & _
                "AND CF.CODFORCOBRO = TF.CODFORCOBRO " & _
                "AND CF.CODINGRESO = CH.CODINGRESO " & _
                "AND CF.CODFORMACOBRO = CH.CODFORMACOBRO " & _
                "AND CF.CODMONEDA = M.CODMONEDA " & _
                "AND CH.CODBANCO = B.CODBANCO " & _
                "AND I.TIPOINGRESO = 0 " & _
                "AND I.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
                "UNION ALL " & _
                "SELECT MAX(CAST(I.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & _
                "MAX(CONVERT(VARCHAR(10), I.FECINGRESO, 103)) AS FECHA, " & _
                "MAX(RTRIM(C.NUMEROCAJA)) AS CAJA, " & _
                "1 AS MOVIMIENTO, " & _
                "2 AS ORDEN, " & _
                "'INGRESOS POR FACTURAS COBRADAS' AS TITULO, " & _
                "MAX(RTRIM(TF.NUMFORCOBRO)) AS NUMFORCOBRO, " & _
                "MAX(RTRIM(TF.DESFORCOBRO)) AS DESFORCOBRO, " & _
                "'' AS COMPROBANTE, " & _
                "'' AS NUMCHEQUE, " & _
                "'' AS NUMBANCO, " & _
                "'' AS DESBANCO, " & _
                "'' AS NUMCLIENTE, " & _
                "'' AS CLIENTE, " & _
                "MAX(M.CODMONEDA) AS CODMONEDA, " & _
                "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
                "MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                "MAX(CF.COTIZACION1) AS COTIZACION1, " & _
                "(SUM(CF.IMPORTE )) - (SUM(CASE RTRIM(TF.NUMFORCOBRO) WHEN 'EFE' THEN ISNULL(I.VUELTO, 0) ELSE 0 END)) AS IMPORTE,  " & _
                " (SUM(CF.IMPORTE * CF.COTIZACION1)) -  (SUM(CASE RTRIM(TF.NUMFORCOBRO) WHEN 'EFE' THEN ISNULL(I.VUELTO, 0) * I.COTIZACION1 ELSE 0 END))  AS IMPORTEINFORME, " & _
                "'' AS VENDEDOR, " & _
                "'' AS VENCIMIENTO " & _
                "FROM CAJAINGRESOS I, CAJA C, MONEDA M, CAJAFORMACOBRO CF, TIPOFORMACOBRO TF WHERE " & _
                "I.NUMCAJA = C.NUMCAJA " & _
                "AND I.CODINGRESO = CF.CODINGRESO " & _
                "AND CF.CODFORCOBRO = TF.CODFORCOBRO " & _
                "AND CF.CODMONEDA = M.CODMONEDA " & _
                "AND I.TIPOINGRESO = 0 " & _
                "AND (SELECT COUNT(CCR.CODFORMACOBRO) FROM CAJAFORMACOBRO CFC, CAJACHEQUESRECIBIDOS CCR " & _
                "WHERE CFC.CODINGRESO = CCR.CODINGRESO " & _
                "AND CFC.CODFORMACOBRO = CCR.CODFORMACOBRO " & _
                "AND CFC.CODFORCOBRO = CF.CODFORCOBRO) = 0 " & _
                "AND I.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
                "GROUP BY I.FECINGRESO, I.NUMCAJA, CF.CODFORCOBRO, CF.CODMONEDA " & _
                "ORDER BY FECHAORDEN, CAJA, ORDEN, NUMFORCOBRO, NUMCHEQUE, NUMMONEDA"

            ' Everything that touches the database or ds is inside Try, so the Finally block
            ' closes sqlc even when a step throws.
            Try
                ' ReadXml must supply the Detalle and Cabecera tables and every Campo and Numero
                ' column written below. If one is missing, an exception is raised and reported by
                ' the Catch.
                ds.ReadXml(direccion)
                ser.Abrir(sqlc)
                cmd.Connection = sqlc
                cmd.CommandText = sql
                ' Columns are read by the aliases of the first SELECT, which name the whole UNION
                ' result.
                dr = cmd.ExecuteReader

                While dr.Read
                    row = ds.Tables("Detalle").NewRow

                    ' Numero4 is the amount in the report currency. Rows already in codMoneda keep
                    ' IMPORTE. Other rows divide IMPORTEINFORME (IMPORTE times its COTIZACION1) by
                    ' cotizacion, which is converted from its string at run time. For example, a
                    ' cheque of 10 at 7300 gives 73000; with cotizacion "7300" and canDecimales 2,
                    ' Numero4 is 10.00. Math.Round rounds exact halves to even.
                    If codMoneda = dr("CODMONEDA") Then
                        row("Numero4") = dr("IMPORTE")
                    Else
                        row("Numero4") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If

                    row("Campo1") = dr("FECHA")
                    row("Campo2") = dr("CAJA")
                    ' Numero1 carries ORDEN: 1 for a single cheque, 2 for a summed collection
                    ' line.
                    row("Numero1") = dr("ORDEN")
                    row("Campo3") = dr("TITULO")
                    row("Campo4") = dr("NUMFORCOBRO")
                    row("Campo5") = dr("DESFORCOBRO")
                    row("Campo6") = dr("COMPROBANTE")
                    ' Totals rows return empty strings for cheque, bank, client, seller and due
                    ' date, so these fields are blank rather than null for ORDEN 2.
                    row("Campo7") = dr("NUMCHEQUE")
                    row("Campo8") = dr("NUMBANCO")
                    row("Campo9") = dr("DESBANCO")
                    row("Campo10") = dr("NUMCLIENTE") 'PLANILLA RECAUDACION Y COBRANZA CAJA
                    row("Campo11") = dr("CLIENTE") 'PLANILLA RECAUDACION Y COBRANZA CAJA
                    row("Campo12") = dr("VENDEDOR") 'PLANILLA RECAUDACION Y COBRANZA CAJA
                    row("Campo13") = dr("VENCIMIENTO") 'PLANILLA RECAUDACION Y COBRANZA CAJA
                    row("Campo14") = dr("NUMMONEDA")
                    row("Campo15") = dr("DESMONEDA")
                    row("Numero2") = dr("COTIZACION1")
                    row("Numero3") = dr("IMPORTE")
                    ' MOVIMIENTO is the constant 1 in both branches of this query.
                    row("Numero5") = dr("MOVIMIENTO")

                    ds.Tables("Detalle").Rows.Add(row)
                End While

                ' One Cabecera row is added per call, after all detail rows. It is not added if
                ' anything earlier in the Try throws.
                row = ds.Tables("Cabecera").NewRow

                row("Campo1") = empDescripcion
                row("Campo2") = desdeFecha
                row("Campo3") = hastaFecha
                row("Campo4") = desdeCaja 'PLANILLA RECAUDACION
                row("Campo5") = hastaCaja 'PLANILLA RECAUDACION
                row("Campo6") = moneda
                ' cotizacion is stored as the caller passed it, and the column's type decides how
                ' the string is converted.
                row("Numero2") = cotizacion


                ds.Tables("Cabecera").Rows.Add(row)
            Catch ex As Exception
                ' On failure the message is shown and ds is still returned, possibly with some
                ' Detalle rows and no Cabecera row.
                MsgBox(ex.ToString)
            Finally
                ' This runs on every path, including when ReadXml or Abrir threw before the
                ' connection was used.
                ser.Cerrar(sqlc)
            End Try
            Return ds
    End Function
    ''' <summary>
    ''' Fills the same Detalle/Cabecera layout from a four-branch UNION ALL. ORDEN 1 is collector
    ''' receipts from COBRANZAS, 2 is cheques on cash sales, and 3 is other cash-sale collection
    ''' types summed per income date (not per register). ORDEN 4 is cash outflows.
    ''' condicionesCobranza, condicionesIngreso and condicionesEgreso are appended verbatim after
    ''' their branch's company filter and are followed directly by GROUP BY, UNION ALL or ORDER BY.
    ''' Each non-empty value must therefore continue its WHERE clause and end with a space.
    ''' </summary>
    Public Function infPlanillaRecaudacionCobranzaCaja(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, _
                                               ByVal codMoneda As Int64, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Int32, _
                                               ByVal tipo As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, ByVal condicionesCobranza As String) As DataSet
        ' Earlier report rows are dropped before this one is built.
        ds.Clear()
        ' A receipt can join several affected sales and a cheque, so rows are grouped by receipt
        ' number, collection type and currency, with MAX on every column. IMPORTE takes the MAX of
        ' IMPORTECOBRO - VUELTOMR rather than a sum, so a receipt of 500 repeated by three joined
        ' sales still shows 500. Without a cheque, BANCO falls back to the collection type
        ' description. Because UNION takes names from this first SELECT, later aliases DESBANCO,
        ' NUMCHEQUE and NUMMONEDA are read as BANCO, NUMERO and MONEDA.
        sql = " SELECT MAX(COB.FECHACOBRO) AS FECHAORDEN, 1 AS ORDEN,  MAX(CONVERT(VARCHAR(10), COB.FECHACOBRO, 103)) AS FECHA,  MAX(RTRIM(C.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(C.DESCOBRADOR)) AS COBRADOR, " & _
                    " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS FORMACOBRO,  CAST(MAX(COB.NUMCOMPROBANTE) AS VARCHAR) AS COMPROBANTE, " & _
                    " MAX(ISNULL(RTRIM(B.NUMBANCO), '')) AS NUMBANCO, MAX(ISNULL(RTRIM(B.DESBANCO), RTRIM(TC.DESFORCOBRO))) AS BANCO,  MAX(ISNULL(RTRIM(CH.NUMCHEQUE), '')) AS NUMERO, MAX(ISNULL(RTRIM(CH.LIBRADOR), '')) AS LIBRADOR, " & _
                    " MAX(RTRIM(VEN.NUMVENDEDOR)) AS VENDEDOR, " & _
                    " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS MONEDA, " & _
                    " MAX(COB.COTIZACION1) AS FACTOR, MAX((COB.IMPORTECOBRO - COB.VUELTOMR)) AS IMPORTE,  MAX(((COB.IMPORTECOBRO - COB.VUELTOMR) * COB.COTIZACION1)  ) AS IMPORTEINFORME, " & _
                    " MAX(ISNULL(CONVERT(VARCHAR(10), CH.FECHAVCTO, 103), '')) AS VENCIMIENTO" & _
                    " FROM COBRANZAS COB INNER JOIN COBRADOR C ON COB.CODCOBRADOR = C.CODCOBRADOR INNER JOIN TIPOFORMACOBRO TC ON COB.CODFORCOBRO = TC.CODFORCOBRO INNER JOIN MONEDA M ON MON_CODMONEDA = M.CODMONEDA LEFT OUTER JOIN FACTURAAFECTADA FA ON COB.CODCOBRANZA = FA.CODCOBRANZA " & _
                    "AND COB.CODFORCOBRO = FA.CODFORCOBRO AND COB.MON_CODMONEDA = FA.CODMONEDA LEFT OUTER JOIN VENTAS V ON FA.CODVENTA = V.CODVENTA LEFT OUTER JOIN VENDEDOR VEN ON V.CODVENDEDOR = VEN.CODVENDEDOR " & _
                    "LEFT OUTER JOIN CHEQUERECIBIDO CH ON COB.CODCOBRANZA = CH.CODCOBRANZA AND COB.CODFORCOBRO = CH.CODFORCOBRO AND COB.MON_CODMONEDA = CH.COB_CODMONEDA LEFT OUTER JOIN BANCO B ON CH.CODBANCO = B.CODBANCO" & _
                    " WHERE COB.CODEMPRESA = " & empCodigo & " " & condicionesCobranza & _
                    "GROUP BY COB.NUMCOMPROBANTE, COB.CODFORCOBRO, COB.MON_CODMONEDA " & _
                "UNION ALL " & _
                "/*FACTURAS CONTADO COBRADAS EN CAJA*/ " & _
                 "SELECT CAST(I.FECINGRESO AS DATETIME) AS FECHAORDEN, 2 AS ORDEN, CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHA, '' AS NUMCOBRADOR, 'VENTAS CONTADO' AS COBRADOR, " & _
                 "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, " & _
                 "RTRIM(TF.DESFORCOBRO) AS FORMACOBRO, " & _
                 "/*COMPROBANTE*/ CASE (SELECT COUNT(CFC.CODINGRESO) FROM CAJAFACTURASCOBRADAS CFC WHERE CFC.CODINGRESO = I.CODINGRESO) WHEN 1 THEN (SELECT CAST(V.NUMVENTA AS VARCHAR(15)) FROM CAJAFACTURASCOBRADAS CFC, VENTAS V WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND CFC.CODINGRESO = I.CODINGRESO) ELSE (SELECT CAST(MIN(V.NUMVENTA) AS VARCHAR(15)) + ' - ' + CAST(MAX(V.NUMVENTA) AS VARCHAR(15)) FROM CAJAFACTURASCOBRADAS CFC, VENTAS V WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND CFC.CODINGRESO = I.CODINGRESO GROUP BY CFC.CODINGRESO) END AS COMPROBANTE, " & _
                 "/*COMPROBANTE*/ RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
                 "RTRIM(B.DESBANCO) AS BANCO, " & _
                 "RTRIM(CH.NUMCHEQUE) AS NUMERO, " & _
                 "RTRIM(CH.LIBRADOR) AS LIBRADOR, " & _
                 "(SELECT MAX(RTRIM(VE.NUMVENDEDOR)) AS VENDEDOR FROM CAJAFACTURASCOBRADAS CFC, VENTAS V, VENDEDOR VE WHERE CFC.CODVENTA = V.CODVENTA " & _
                 "AND V.CODVENDEDOR = VE.CODVENDEDOR AND CFC.CODINGRESO = I.CODINGRESO) AS VENDEDOR, " & _
                 "M.CODMONEDA AS CODMONEDA, " & _
                 "RTRIM(M.NUMMONEDA) AS MONEDA, " & _
                 "CH.COTIZACION1 AS FACTOR, " & _
                 "CH.IMPORTE AS IMPORTE, " & _
                 "(CH.IMPORTE * CH.COTIZACION1) AS IMPORTEINFORME, " & _
                 "CONVERT(VARCHAR(10), CH.FECHAVCTO, 103) AS VENCIMIENTO " & _
                "FROM CAJAINGRESOS I, CAJA C, MONEDA M, CAJAFORMACOBRO CF, TIPOFORMACOBRO TF, CAJACHEQUESRECIBIDOS CH,BANCO B " & _
                "WHERE " & _
                " I.NUMCAJA = C.NUMCAJA " & _
                "AND CF.CODMONEDA = M.CODMONEDA " & _
                "AND I.CODINGRESO = CF.CODINGRESO " & _
                "AND CF.CODFORCOBRO = TF.CODFORCOBRO " & _
                "AND CF.CODINGRESO = CH.CODINGRESO " & _
                "AND CF.CODFORMACOBRO = CH.CODFORMACOBRO " & _
                "AND CH.CODBANCO = B.CODBANCO " & _
                "AND I.TIPOINGRESO = 0 " & _
                "AND I.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
                "UNION ALL " & _
                "SELECT MAX(CAST(I.FECINGRESO AS DATETIME)) AS FECHAORDEN, 3 AS ORDEN, MAX(CONVERT(VARCHAR(10), I.FECINGRESO, 103)) AS FECHA, '' AS NUMCOBRADOR, '' AS COBRADOR, MAX(RTRIM(TF.NUMFORCOBRO)) AS NUMFORCOBRO, " & _
                "MAX(RTRIM(TF.DESFORCOBRO)) AS FORMACOBRO, " & _
                "'' AS COMPROBANTE, '' AS NUMBANCO, MAX(RTRIM(TF.DESFORCOBRO)) AS DESBANCO, '' AS NUMERO, '' AS LIBRADOR, '' AS VENDEDOR, MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
                " MAX(CF.COTIZACION1) AS FACTOR, " & _
                " SUM(CF.IMPORTE) - SUM (CASE RTRIM(TF.NUMFORCOBRO) WHEN 'EFE' THEN ISNULL(I.VUELTO, 0) ELSE 0 END) AS IMPORTE, " & _
                " SUM(CF.IMPORTE * CF.COTIZACION1) - SUM (CASE RTRIM(TF.NUMFORCOBRO) WHEN 'EFE' THEN ISNULL(I.VUELTO, 0) * I.COTIZACION1 ELSE 0 END) AS IMPORTEINFORME, " & _
                "'' AS VENCIMIENTO" & _
                " FROM CAJAINGRESOS I, CAJA C, MONEDA M, CAJAFORMACOBRO CF, TIPOFORMACOBRO TF WHERE " & _
                " I.NUMCAJA = C.NUMCAJA " & _
                "AND I.CODINGRESO = CF.CODINGRESO " & _
                "AND CF.CODFORCOBRO = TF.CODFORCOBRO " & _
                "AND CF.CODMONEDA = M.CODMONEDA " & _
                "AND I.TIPOINGRESO = 0 " & _
                "AND (SELECT COUNT(CCR.CODFORMACOBRO) FROM CAJAFORMACOBRO CFC, CAJACHEQUESRECIBIDOS CCR " & _
                " WHERE CFC.CODINGRESO = CCR.CODINGRESO AND CFC.CODFORMACOBRO = CCR.CODFORMACOBRO AND CFC.CODFORCOBRO = CF.CODFORCOBRO) = 0 " & _
                "AND I.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
                "GROUP BY I.FECINGRESO, CF.CODFORCOBRO, CF.CODMONEDA " & _
                "UNION ALL " & _
                "SELECT CAST(E.FECHAMOVIMIENTO AS DATETIME) AS FECHAORDEN, 4 AS ORDEN, CONVERT(VARCHAR(10), E.FECHAMOVIMIENTO, 103) AS FECHA, '' AS NUMCOBRADOR, '' AS COBRADOR, RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS FORMACOBRO," & _
                " '' AS COMPROBANTE, '' AS NUMBANCO, RTRIM(TE.DESTIPOEGRESO) AS BANCO, '' AS NUMCHEQUE, '' AS LIBRADOR, '' AS VENDEDOR, M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                "E.COTIZACION1 AS FACTOR, E.IMPORTE AS IMPORTE, E.IMPORTE * E.COTIZACION1 AS IMPORTEINFORME, '' AS VENCIMIENTO" & _
                " FROM CAJAEGRESOS E, CAJA C, MONEDA M, TIPOEGRESO TE WHERE " & _
                " E.NUMCAJA = C.NUMCAJA " & _
                "AND E.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                "AND E.CODMONEDA = M.CODMONEDA " & _
                "AND E.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & _
                "ORDER BY FECHAORDEN, ORDEN, NUMCOBRADOR, NUMFORCOBRO, NUMERO, MONEDA "

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The query sorts by FECHAORDEN, then ORDEN. For equal FECHAORDEN values, collector
            ' receipts come before cash-sale cheques, summed collection types and outflows.
            dr = cmd.ExecuteReader

            While dr.Read
                row = ds.Tables("Detalle").NewRow

                ' The raw sort date goes to Campo14, and Campo1 gets the dd/mm/yyyy text from
                ' style 103.
                row("Campo14") = dr("FECHAORDEN")
                row("Numero1") = dr("ORDEN")
                row("Campo1") = dr("FECHA")
                row("Campo2") = dr("NUMCOBRADOR")
                row("Campo3") = dr("COBRADOR")
                row("Campo4") = dr("NUMFORCOBRO")
                row("Campo5") = dr("FORMACOBRO")
                row("Campo6") = dr("COMPROBANTE")
                row("Campo8") = dr("NUMBANCO")
                row("Campo9") = dr("BANCO")
                ' NUMERO holds the cheque number; summed and outflow rows give an empty string.
                row("Campo7") = dr("NUMERO")
                row("Campo11") = dr("LIBRADOR")
                row("Campo12") = dr("VENDEDOR") 'PLANILLA RECAUDACION Y COBRANZA CAJA 
                row("Campo13") = dr("VENCIMIENTO") 'PLANILLA RECAUDACION Y COBRANZA CAJA   
                row("Campo15") = dr("MONEDA")
                row("Numero2") = dr("FACTOR")
                row("Numero3") = dr("IMPORTE")
                ' This uses the same currency rule as the first method. Outflows are converted the
                ' same way and stay positive, so only Numero1 = 4 marks them.
                If codMoneda = dr("CODMONEDA") Then
                    row("Numero4") = dr("IMPORTE")
                Else
                    row("Numero4") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                End If

                ds.Tables("Detalle").Rows.Add(row)
            End While

            ' One header row per call, added only if the loop finished without an exception.
            row = ds.Tables("Cabecera").NewRow

            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja 'PLANILLA RECAUDACION
            row("Campo5") = hastaCaja 'PLANILLA RECAUDACION
            row("Campo6") = moneda
            row("Numero2") = cotizacion


            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' The partly filled ds is still returned after the message.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds

    End Function

    ''' <summary>
    ''' Lists the company's branches, each with its zone path, in Detalle and puts the company
    ''' description in Cabecera. tipo 1 sorts by the zero-padded number; any other value sorts by
    ''' the trimmed code text.
    ''' </summary>
    Function infSucursal(ByVal tipo As Byte) As DataSet
        ds.Clear()
        ' NUMERO left-pads the code with zeros to five characters, so '42' becomes '00042' and
        ' sorts before '100', unlike plain text order. A code longer than five characters gives
        ' REPLICATE a negative count, which yields NULL. DESZONA joins zone, country, department
        ' and city; under SQL Server's default null concatenation, one missing part makes it NULL,
        ' which ISNULL turns into a single space.
        sql = "SELECT REPLICATE('0',5-LEN(S.NUMSUCURSAL))+LTRIM(RTRIM(S.NUMSUCURSAL)) AS NUMERO," & _
              "RTRIM(S.NUMSUCURSAL) AS CODIGO, " & _
              "RTRIM(S.DESSUCURSAL) AS DESCRIPCION, " & _
              "RTRIM(S.TELEFONO) AS TELEFONO, " & _
              "RTRIM(S.DIRECCION) AS DIRECCION, " & _
              "ISNULL(S.CODZONA,0) AS CODZONA, " & _
              "ISNULL((RTRIM(Z.DESZONA)+' / '+RTRIM(P.DESPAIS)+' / '+RTRIM(D.DESDEPARTAMENTO)+' / '+RTRIM(C.DESCIUDAD)),' ') AS DESZONA " & _
              "FROM SUCURSAL S LEFT OUTER JOIN ZONA Z ON S.CODZONA = Z.CODZONA LEFT OUTER JOIN CIUDAD C ON Z.CODCIUDAD = C.CODCIUDAD " & _
              "LEFT OUTER JOIN DEPARTAMENTO D ON C.CODDEPARTAMENTO = D.CODDEPARTAMENTO LEFT OUTER JOIN PAIS P ON D.CODPAIS = P.CODPAIS " & _
              "WHERE S.CODEMPRESA = " & empCodigo & " " & _
              "ORDER BY "
        ' The query text ends with an open ORDER BY, so exactly one sort column must be appended
        ' here.
        If tipo = 1 Then
            sql = sql & " NUMERO"
        Else
            sql = sql & " CODIGO"
        End If
        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                ' Campo1 gets the unpadded code; NUMERO only decides row order.
                row("Campo1") = dr("CODIGO")
                row("Campo2") = dr("DESCRIPCION")
                row("Campo3") = dr("DIRECCION")
                row("Campo4") = dr("TELEFONO")
                row("Campo5") = dr("DESZONA")
                ds.Tables("Detalle").Rows.Add(row)
            Loop
            ' The header carries only the company description.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' The message is shown and ds is returned with whatever rows were added.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
End Class
