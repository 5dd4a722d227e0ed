Imports System.Data.SqlClient

Imports Funcion

Imports BD

Partial Public Class Informes

    ''' <summary>
    ''' Fills the shared ds with a cash receipts control report: every receipt of type 0 becomes one
    ''' detail row per invoice it paid (Numero10 = 1), then one per payment form used (Numero10 =
    ''' 2), followed by a single header row. Each row gives amounts in three forms: Numero2 in the
    ''' document's own currency, Numero3 in the receipt currency, and Numero4 in the report currency
    ''' given by codMoneda and the exchange rate in cotizacion.
    ''' </summary>
    Public Function infControlCargaMovimientosCaja(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimalesInforme As Integer, ByVal canDecimalesIngreso As Integer, ByVal condiciones As String, ByVal DesdeForCobro As String, ByVal hastaforCobro As String) As DataSet
        ' ds is a class field reused by every report method, so its data is emptied first;
        ' otherwise rows from an earlier report would stay in the returned set.
        Call ds.Clear()

        ' Main query, one row per receipt of the current company. condiciones is appended as raw
        ' SQL, so it must be empty or start with AND. The change is negated so it subtracts in the
        ' report. VUELTOINFORME is that change multiplied by the receipt's rate, with a null
        ' change counted as 0; VUELTO itself can still be null. Style 103 gives dates as
        ' dd/mm/yyyy text.
        sql = "SELECT CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECINGRESO, CI.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS NUMEROCAJA, " & _
              "CI.CODINGRESO AS CODINGRESO, CI.CODMONEDA AS CODMONEDAINGRESO, RTRIM(MI.NUMMONEDA) AS NUMMONEDAINGRESO, RTRIM(MI.DESMONEDA) AS DESMONEDAINGRESO, " & _
              "CI.VUELTO * -1 AS VUELTO, (ISNULL(CI.VUELTO, 0) * CI.COTIZACION1) * -1 AS VUELTOINFORME, CI.COTIZACION1 AS COTIZACION " & _
              "FROM CAJAINGRESOS CI, CAJA C, SUCURSAL S, MONEDA MI, COBRADOR CB " & _
              "WHERE CI.NUMCAJA = C.NUMCAJA AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CB.CODCOBRADOR " & _
              "AND CI.CODMONEDA = MI.CODMONEDA " & _
              "AND CI.TIPOINGRESO = 0 " & _
              "AND CI.CODEMPRESA = " & empCodigo & " " & condiciones & " "


        ' This filter applies only when a lower payment-form bound is given; an upper bound on its
        ' own is ignored. It keeps receipts that have at least one payment form whose NUMFORCOBRO
        ' falls in the range. The comparison is done on text, and quotes are doubled before being
        ' embedded.
        If Not DesdeForCobro = "" Then
            If Not hastaforCobro = "" Then
                sql = sql & " AND " & _
                         " ( SELECT COUNT(CFF.CODFORCOBRO) FROM CAJAFORMACOBRO CFF " & _
                         " INNER JOIN TIPOFORMACOBRO TFC ON TFC.CODFORCOBRO = CFF.CODFORCOBRO " & _
                         " WHERE TFC.NUMFORCOBRO > = '" & Replace(DesdeForCobro, "'", "''") & "' AND TFC.NUMFORCOBRO < = '" & Replace(hastaforCobro, "'", "''") & "' AND CFF.CODINGRESO = CI.CODINGRESO) > 0 "
            Else
                sql = sql & " AND " & _
                         " ( SELECT COUNT(CFF.CODFORCOBRO) FROM CAJAFORMACOBRO CFF " & _
                         " INNER JOIN TIPOFORMACOBRO TFC ON TFC.CODFORCOBRO = CFF.CODFORCOBRO " & _
                         " WHERE TFC.NUMFORCOBRO > = '" & Replace(DesdeForCobro, "'", "''") & "' AND CFF.CODINGRESO = CI.CODINGRESO) > 0 "
            End If
        End If

        ' Sorting by date, cash box label and then receipt code keeps all rows of one receipt
        ' together and in order.
        sql = sql & " ORDER BY CAST(FECINGRESO AS DATETIME), NUMEROCAJA, CODINGRESO "


        Try

            ' Loads the report layout from direccion, which supplies the "Detalle" and "Cabecera"
            ' tables. This must happen before any NewRow call.
            Call ds.ReadXml(direccion)

            ' dr stays open on sqlc for the whole loop, so the per-receipt queries below run on
            ' the separate connection sqlc1 through cmd1.
            Call ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Do While dr.Read
                ' Invoices settled by this receipt. IMPORTE is the invoice total (exempt + taxed +
                ' VAT − discount) in the invoice currency. IMPORTEFACTURA multiplies it by the
                ' invoice rate. IMPORTEFACTURAINGRESO then divides by the receipt rate. For
                ' example, a total of 100 at rate 7000 on a receipt at rate 1 gives 700000.
                sql = "SELECT CF.CODVENTA AS CODVENTA, RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(V.NUMVENTA) AS NUMVENTA, " & _
                        "V.CODMONEDA AS CODMONEDA, RTRIM(MV.NUMMONEDA) AS NUMMONEDAVENTA, RTRIM(MV.DESMONEDA) AS DESMONEDAVENTA, " & _
                        "V.COTIZACION1 AS COTIZACION, (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & _
                        "((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEFACTURA, " & _
                        "(((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) / CI.COTIZACION1) AS IMPORTEFACTURAINGRESO, " & _
                        "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA " & _
                        "FROM CAJAINGRESOS CI, CAJAFACTURASCOBRADAS CF, VENTAS V, TIPOCOMPROBANTE TC, MONEDA MV " & _
                        "WHERE CI.CODINGRESO = CF.CODINGRESO AND CF.CODVENTA = V.CODVENTA AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                        "AND V.CODMONEDA = MV.CODMONEDA " & _
                        "AND CI.CODINGRESO = " & dr.Item("CODINGRESO") & " "
                sql = sql & " ORDER BY NUMVENTA "

                Try
                    Call ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql
                    dr1 = cmd1.ExecuteReader
                    Do While dr1.Read
                        ' Every detail row repeats the receipt's date, cash box, code, currency,
                        ' rate and change, so the report can group on Numero1 without a separate
                        ' receipt table.
                        row = ds.Tables("Detalle").NewRow
                        row("Campo1") = dr.Item("FECINGRESO")
                        row("Campo2") = dr.Item("NUMEROCAJA")
                        row("Numero1") = dr.Item("CODINGRESO")
                        row("Campo3") = dr.Item("NUMMONEDAINGRESO")
                        row("Campo4") = dr.Item("DESMONEDAINGRESO")
                        row("Numero5") = dr.Item("COTIZACION")
                        row("Numero7") = dr.Item("VUELTO")
                        ' Numero8 is the change in the report currency. If the receipt is already
                        ' in that currency, the change is copied unchanged. Otherwise the
                        ' multiplied amount is divided by cotizacion, converted from text, and
                        ' rounded. For example, -35000 / "7000" with 2 decimals gives -5.
                        If codMoneda = dr.Item("CODMONEDAINGRESO") Then
                            row("Numero8") = dr.Item("VUELTO")
                        Else
                            row("Numero8") = Math.Round(dr.Item("VUELTOINFORME") / cotizacion, canDecimalesInforme)
                        End If
                        row("Campo5") = dr1.Item("COMPROBANTE")
                        row("Campo6") = dr1.Item("NUMVENTA")
                        row("Campo7") = dr1.Item("NUMMONEDAVENTA")
                        row("Numero6") = dr1.Item("COTIZACION")
                        row("Numero2") = dr1.Item("IMPORTE")
                        ' Numero3 is the invoice amount in the receipt currency. The amount is
                        ' copied when the currencies match. Otherwise the converted amount is
                        ' rounded to 0 decimals if the receipt currency's DECIMALES value is 0, or
                        ' to canDecimalesIngreso decimals if not.
                        If dr.Item("CODMONEDAINGRESO") = dr1.Item("CODMONEDA") Then
                            row("Numero3") = dr1.Item("IMPORTE")
                        Else
                            If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dr.Item("CODMONEDAINGRESO"), empCodigo) = 0 Then
                                row("Numero3") = Math.Round(dr1.Item("IMPORTEFACTURAINGRESO"), 0)
                            Else
                                row("Numero3") = Math.Round(dr1.Item("IMPORTEFACTURAINGRESO"), canDecimalesIngreso)
                            End If
                        End If
                        ' Numero4 is the invoice amount in the report currency, using the same
                        ' copy-or-divide rule as the change.
                        If codMoneda = dr1.Item("CODMONEDA") Then
                            row("Numero4") = dr1.Item("IMPORTE")
                        Else
                            row("Numero4") = Math.Round(dr1.Item("IMPORTEFACTURA") / cotizacion, canDecimalesInforme)
                        End If
                        ' Numero10 tells the report which kind of line this is: 1 for an invoice
                        ' line and 2 for a payment-form line.
                        row("Numero10") = 1
                        row("Campo8") = dr1.Item("FECHAVENTA")
                        Call ds.Tables("Detalle").Rows.Add(row)
                    Loop
                Catch ex As Exception
                    ' An error here is shown to the user and the loop moves on to the next
                    ' receipt, so the returned report can be missing lines without any other sign.
                    MsgBox(ex.ToString)
                Finally
                    dr1.Close()
                End Try

                ' Payment forms of this receipt. IMPORTE is in the payment's currency.
                ' IMPORTEFORMACOBRO multiplies it by the payment rate, and
                ' IMPORTEFORMACOBROINGRESO divides that by the receipt rate, mirroring the invoice
                ' query.
                sql = "SELECT RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, CFC.CODMONEDA AS CODMONEDA, RTRIM(MF.NUMMONEDA) AS NUMMONEDAFORMACOBRO, " & _
                        "RTRIM(MF.DESMONEDA) AS DESMONEDAFORMACOBRO, CFC.COTIZACION1 AS COTIZACION, CFC.IMPORTE AS IMPORTE, " & _
                        "(CFC.IMPORTE * CFC.COTIZACION1) AS IMPORTEFORMACOBRO, " & _
                        "(CFC.IMPORTE * CFC.COTIZACION1 / CI.COTIZACION1) AS IMPORTEFORMACOBROINGRESO " & _
                        "FROM CAJAINGRESOS CI, CAJAFORMACOBRO CFC, TIPOFORMACOBRO TF, MONEDA MF " & _
                        "WHERE CI.CODINGRESO = CFC.CODINGRESO AND CFC.CODFORCOBRO = TF.CODFORCOBRO " & _
                        "AND CFC.CODMONEDA = MF.CODMONEDA " & _
                        "AND CI.CODINGRESO = " & dr.Item("CODINGRESO") & " "
                    sql = sql & " ORDER BY CODFORMACOBRO "
                Try
                    Call ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql
                    dr1 = cmd1.ExecuteReader
                    Do While dr1.Read
                        row = ds.Tables("Detalle").NewRow
                        row("Campo1") = dr.Item("FECINGRESO")
                        row("Campo2") = dr.Item("NUMEROCAJA")
                        row("Numero1") = dr.Item("CODINGRESO")
                        row("Campo3") = dr.Item("NUMMONEDAINGRESO")
                        row("Campo4") = dr.Item("DESMONEDAINGRESO")
                        row("Numero5") = dr.Item("COTIZACION")
                        row("Numero7") = dr.Item("VUELTO")
                        If codMoneda = dr.Item("CODMONEDAINGRESO") Then
                            row("Numero8") = dr.Item("VUELTO")
                        Else
                            row("Numero8") = Math.Round(dr.Item("VUELTOINFORME") / cotizacion, canDecimalesInforme)
                        End If
                        ' Payment-form rows leave Campo6 and Campo8 unset, because those fields
                        ' only apply to invoices.
                        row("Campo5") = dr1.Item("NUMFORCOBRO")
                        row("Campo7") = dr1.Item("NUMMONEDAFORMACOBRO")
                        row("Numero6") = dr1.Item("COTIZACION")
                        row("Numero2") = dr1.Item("IMPORTE")
                        ' The same rounding rule for Numero3 as on invoice lines, driven by the
                        ' receipt currency's DECIMALES.
                        If dr.Item("CODMONEDAINGRESO") = dr1.Item("CODMONEDA") Then
                            row("Numero3") = dr1.Item("IMPORTE")
                        Else
                            If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dr.Item("CODMONEDAINGRESO"), empCodigo) = 0 Then
                                row("Numero3") = Math.Round(dr1.Item("IMPORTEFORMACOBROINGRESO"), 0)
                            Else
                                row("Numero3") = Math.Round(dr1.Item("IMPORTEFORMACOBROINGRESO"), canDecimalesIngreso)
                            End If
                        End If
                        If codMoneda = dr1.Item("CODMONEDA") Then
                            row("Numero4") = dr1.Item("IMPORTE")
                        Else
                            row("Numero4") = Math.Round(dr1.Item("IMPORTEFORMACOBRO") / cotizacion, canDecimalesInforme)
                        End If
                        row("Numero10") = 2
                        Call ds.Tables("Detalle").Rows.Add(row)
                    Loop
                Catch ex As Exception
                    MsgBox(ex.ToString)
                Finally
                    dr1.Close()
                End Try
            Loop

            ' The header row is always added once after the loop, even when no receipts matched.
            ' It records the company, the filter ranges, the report currency and its rate.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Numero2") = cotizacion
            Call ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Any failure in the main query is shown to the user, and ds is still returned holding
            ' whatever rows were added before the error.
            MsgBox(ex.ToString)
        Finally
            ' Both connections are closed, because the nested queries may have opened sqlc1.
            Call ser.Cerrar(sqlc)
            Call ser.Cerrar(sqlc1)
        End Try

        ' The returned object is the shared ds field itself, so the next report call that clears
        ' it also empties what this caller holds.
        Return ds

    End Function

    ''' <summary>
    ''' Fills the shared ds with one detail row per miscellaneous cash movement. Income rows
    ''' (receipts of type 1) and expense rows from CAJAEGRESOS are merged in a single query, with
    ''' Numero5 = 1 for income and 2 for expense, followed by a header row.
    ''' </summary>
    Public Function infControlCargaMovimientosIngresoEgreso(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String) As DataSet
        Call ds.Clear()

        ' condicionesIngreso applies only to the income branch and condicionesEgreso only to the
        ' expense branch, and each must start with AND. Both branches take their concept from
        ' TIPOEGRESO. Sorting on the datetime FECHAORDEN keeps the order chronological rather than
        ' by the dd/mm/yyyy text. Within the same date, cash box and payment form, MOVIMIENTO puts
        ' income before expense.
        sql = "SELECT 1 AS MOVIMIENTO, CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA, CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " & _
              "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, CI.CODINGRESO AS NUMERO, CI.OBSERVACION AS OBSERVACION, RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, " & _
              "RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              "CI.COTIZACION1 AS COTIZACION, CI.IMPORTE AS IMPORTE, (CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, " & _
              "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO " & _
              "FROM CAJA C, SUCURSAL S, CAJAINGRESOS CI, TIPOEGRESO TE, MONEDA M, COBRADOR CB, TIPOFORMACOBRO F " & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CB.CODCOBRADOR AND " & _
              "C.NUMCAJA = CI.NUMCAJA AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO AND CI.CODMONEDA = M.CODMONEDA AND " & _
              "CI.CODFORCOBRO = F.CODFORCOBRO AND CI.TIPOINGRESO = 1 AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
              "UNION ALL " & _
              "SELECT 2 AS MOVIMIENTO, CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, CAST(CE.FECHAMOVIMIENTO AS DATETIME) AS FECHAORDEN, " & _
              "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, CE.CODEGRESO AS NUMERO, CE.OBSERVACION AS OBSERVACION, RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, " & _
              "RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              "CE.COTIZACION1 AS COTIZACION, CE.IMPORTE AS IMPORTE, (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & _
              "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO " & _
              "FROM CAJA C, SUCURSAL S, CAJAEGRESOS CE, TIPOEGRESO TE, MONEDA M, COBRADOR CB, TIPOFORMACOBRO F " & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CB.CODCOBRADOR AND " & _
              "C.NUMCAJA = CE.NUMCAJA AND CE.CODTIPOEGRESO = TE.CODTIPOEGRESO AND " & _
              "CE.CODMONEDA = M.CODMONEDA AND CE.CODFORCOBRO = F.CODFORCOBRO AND CE.CODEMPRESA = " & empCodigo & " " & _
              condicionesEgreso & _
              " ORDER BY FECHAORDEN, CAJA, NUMFORCOBRO, MOVIMIENTO, NUMERO"

        Try

            ' Loads the layout that supplies the "Detalle" and "Cabecera" tables before rows are
            ' created.
            Call ds.ReadXml(direccion)


            Call ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = dr.Item("FECHA")
                row("Campo2") = dr.Item("CAJA")
                row("Campo3") = dr.Item("NUMCONCEPTO")
                row("Campo4") = dr.Item("CONCEPTO")
                row("Campo5") = dr.Item("NUMMONEDA")
                row("Campo6") = dr.Item("OBSERVACION")
                row("Campo7") = dr.Item("NUMFORCOBRO")
                row("Campo8") = dr.Item("DESFORCOBRO")
                row("Numero1") = dr.Item("NUMERO")
                row("Numero2") = dr.Item("COTIZACION")
                row("Numero3") = dr.Item("IMPORTE")
                ' Numero4 is the amount in the report currency. It is copied when the currencies
                ' match. Otherwise IMPORTEINFORME (amount times the movement's rate) is divided by
                ' cotizacion and rounded to canDecimales. For example, 10 at rate 7000 into a
                ' report at "1" gives 70000.
                If codMoneda = dr.Item("CODMONEDA") Then
                    row("Numero4") = dr.Item("IMPORTE")
                Else
                    row("Numero4") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                End If
                row("Numero5") = dr.Item("MOVIMIENTO")
                Call ds.Tables("Detalle").Rows.Add(row)
            Loop

            ' One header row with the company, filter ranges, currency and rate, added even when
            ' no movements matched.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Numero2") = cotizacion
            Call ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Errors are only shown to the user. The dataset is still returned with any rows added
            ' so far.
            MsgBox(ex.ToString)
        Finally
            Call ser.Cerrar(sqlc)
        End Try

        ' Returns the shared ds instance, which later report calls will clear and refill.
        Return ds

    End Function

End Class
