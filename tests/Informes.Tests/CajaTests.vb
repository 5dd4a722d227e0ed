''' <summary>Cash-register reports for CAJA01 on 20/05/2026 (sale 1 paid 50000 cash + 40000 cheque + 10000 card,
''' income 30000, expense 20000, opening balance 70000 - 25000), the transfer of 21/05 and the dollar sale of 22/05.</summary>
<Collection("BD")>
Public Class CajaTests
    Inherits PruebaInforme
    ''' <summary>
    ''' SQL fragments, each starting with AND, that restrict income (alias CI) and expenses (alias
    ''' CE) to the main report day, and the register to CAJA01. They are passed into the report
    ''' methods' filter arguments.
    ''' </summary>
    Private Const CI As String = " AND CI.FECINGRESO = '20260520' ", CE As String = " AND CE.FECHAMOVIMIENTO = '20260520' ", Caja1 As String = " AND C.NUMEROCAJA = 'CAJA01' "

    ''' <summary>
    ''' Every test relies on the shared sample data described in the class summary.
    ''' </summary>
    Public Sub New(bd As BaseDeDatos)
        MyBase.New(bd)
    End Sub

    ''' <summary>Runs a test with further movements (codes from 900 on), removed afterwards so the other tests keep their data.</summary>
    Private Sub ConMovimientos(datos As String, prueba As Action)
        bd.Ejecutar(datos)
        Try
            prueba()
        Finally
            ' Runs in Finally, so the five tables lose every row from 900 on even when the
            ' assertions fail. Other tests then see only the shared data.
            bd.Ejecutar("DELETE FROM CAJAINGRESOS WHERE CODINGRESO >= 900 DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO >= 900 DELETE FROM CAJAEGRESOS WHERE CODEGRESO >= 900 " &
                        "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO >= 900 DELETE FROM COBRANZAS WHERE CODCOBRANZA >= 900")
        End Try
    End Sub

    ''' <summary>
    ''' Shared prefix for income rows. Each use appends one VALUES tuple in this column order.
    ''' </summary>
    Private Const Ingreso As String = "INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, IMPORTE, VUELTO, FECINGRESO, FECGRA, CODTIPOEGRESO, CODFORCOBRO) VALUES "
    ''' <summary>CAJA02 on 19/05/2026: 73000 Gs. and 10 US$ without detail, 73000 Gs. in cash less 14600 change, 12 US$ in cash
    ''' less 2 change, an expense of 7300 Gs.: 270100 Gs. or 37 US$ before 20/05.</summary>
    Private Const Caja2 As String = Ingreso & "(901, 1, 1, 10, 2, 1, 1, 73000, 0, '20260519', '20260519', 1, 1) " & Ingreso & "(902, 1, 1, 10, 2, 2, 7300, 10, 0, '20260519', '20260519', 1, 1) " &
        Ingreso & "(903, 0, 1, 10, 2, 1, 1, 73000, 14600, '20260519', '20260519', 1, 1) INSERT INTO CAJAFORMACOBRO VALUES (1, 903, 1, 1, 1, 1, 73000) " &
        Ingreso & "(904, 0, 1, 10, 2, 2, 7300, 12, 2, '20260519', '20260519', 1, 1) INSERT INTO CAJAFORMACOBRO VALUES (1, 904, 1, 2, 7300, 1, 12) " &
        "INSERT INTO CAJAEGRESOS VALUES (901, 2, 1, 1, 1, 1, 7300, '20260519', '20260519', '', NULL, 10)"

    <Fact>
    Public Sub ExtractosDeVariasCajas_SaldoAnteriorDeCadaCajaConSusVueltosEnLaMonedaDelInforme()
        ConMovimientos(Caja2, Sub()
            ' Both extract variants must give the same balances for the same data.
            For Each galbefen In {False, True}
                ' Cot is passed as a string, "1" or "7300", matching the report methods'
                ' exchange-rate argument. Saldo2 is the expected opening balance of CAJA02 in that
                ' currency.
                For Each m In {New With {.Cod = 1L, .Mon = "GS", .Cot = "1", .Saldo2 = 270100D}, New With {.Cod = 2L, .Mon = "USD", .Cot = "7300", .Saldo2 = 37D}}
                    Dim ds = Correr(Function() If(galbefen, inf.infExtractoCajaGalbefen("CAJA01", "CAJA02", Dia, Dia, m.Cod, m.Mon, m.Cot, 2, CI, CE, " AND CI.FECINGRESO < '20260520' ", " AND CE.FECHAMOVIMIENTO < '20260520' ", ""),
                                                                 inf.infExtractoCaja("CAJA01", "CAJA02", Dia, Dia, m.Cod, m.Mon, m.Cot, 2, CI, CE, " AND CI.FECINGRESO < '20260520' ", " AND CE.FECHAMOVIMIENTO < '20260520' ", "")))
                    Dim filas = Det(ds).Cast(Of DataRow)()
                    ' Single requires exactly one CAJA02 row. That register has no movements on
                    ' the report day, so only its opening balance line appears.
                    Fila(filas.Single(Function(r) r("Campo2").Equals("CAJA02 - MARIA LOPEZ")), "Numero6", m.Saldo2)
                    ' Checked only in guaranies. Every CAJA01 row must carry its opening balance
                    ' of 70000−25000=45000.
                    If m.Cod = 1 Then Assert.All(filas.Where(Function(r) r("Campo2").Equals("CAJA01 - JUAN PEREZ")), Sub(r) Fila(r, "Numero6", 45000))
                Next
            Next
        End Sub)
    End Sub

    <Fact>
    Public Sub SaldoAnterior_IngresosConDetalleEnDosMonedasYVueltoEnDolares()
        ConMovimientos(Caja2, Sub()
            ' The opening balance is computed for the day of the CAJA02 movements, with filters
            ' for that day and for everything before it.
            Dim ds = Correr(Function() inf.infSaldoAnteriorCaja("CAJA02", "CAJA02", "TC1", "TC1", "19/05/2026", "19/05/2026", 1, "GS", "1", 0, " AND CI.FECINGRESO = '20260519' ", " AND CE.FECHAMOVIMIENTO = '20260519' ",
                                                                " AND CI.FECINGRESO < '20260519' ", " AND CE.FECHAMOVIMIENTO < '20260519' ", " AND C.NUMEROCAJA = 'CAJA02' ", " AND FECINGRESO = '20260519' ", "", "001", "001", "1.1.1", "1.1.1", "CC1", "CC1"))
            ' Numero2 holds the same 270100 worked out above, so the change is deducted here
            ' exactly as in the extracts.
            Fila(Det(ds).Cast(Of DataRow)().Single(), "Campo30", "CAJA02 - MARIA LOPEZ", "Numero2", 270100)
        End Sub)
    End Sub

    <Fact>
    Public Sub PlanillasDeRecaudacionEnDolares_VueltoSoloDelEfectivoUnaLineaPorFormaYChequeEnSuMoneda()
        ' 27/05: income 910 (73000 cash less 14600 change + 36500 card), income 911 (a 10 US$ cheque), receipt 910 (73000 cash less 14600 change + 36500 card).
        Dim cobro = "INSERT INTO COBRANZAS VALUES (910, 10, 1, 1, 1, 2, '0010010000910', 1, 1, 1, 1, {0}, '20260527', {1}, 109500, 0, {2}, 1, 1, 1) "
        ' IMPORTE is NULL on both incomes, so any amount the reports show must come from the
        ' collection-form rows.
        ConMovimientos(Ingreso & "(910, 0, 1, 10, 1, 1, 1, NULL, 14600, '20260527', '20260527', 1, 1) INSERT INTO CAJAFORMACOBRO VALUES (1, 910, 1, 1, 1, 1, 73000) INSERT INTO CAJAFORMACOBRO VALUES (2, 910, 3, 1, 1, 1, 36500) " &
                       Ingreso & "(911, 0, 1, 10, 1, 1, 1, NULL, 0, '20260527', '20260527', 1, 1) INSERT INTO CAJAFORMACOBRO VALUES (1, 911, 2, 2, 7300, 1, 10) " &
                       "INSERT INTO CAJACHEQUESRECIBIDOS VALUES (1, 911, 1, 'CH-99', 2, 1, 1, 1, 10, '20260627', 10, 7300, 1, '20260527', 'LUIS GOMEZ') " &
                       String.Format(cobro, 1, 73000, 14600) & String.Format(cobro, 3, 36500, 0), Sub()
            Dim ds = Correr(Function() inf.infPlanillaRecaudacionCaja("CAJA01", "CAJA01", "27/05/2026", "27/05/2026", 2, "USD", "7300", 2, 1, " AND I.FECINGRESO = '20260527' ", ""))
            Assert.Equal(3, Det(ds).Count)
            ' Cash less change, converted: (73000−14600)/7300 = 58400/7300 = 8 dollars.
            Fila(Det(ds)(1), "Campo4", "EFE", "Numero3", 58400, "Numero4", 8)
            ' The card line takes no change: 36500/7300 = 5 dollars. The change applies to cash
            ' only.
            Fila(Det(ds)(2), "Campo4", "TAR", "Numero3", 36500, "Numero4", 5)
            ds = Correr(Function() inf.infPlanillaRecaudacionCobranzaCaja("CAJA01", "CAJA01", "27/05/2026", "27/05/2026", 2, "USD", "7300", 2, 1, " AND I.FECINGRESO = '20260527' ", " AND E.FECHAMOVIMIENTO = '20260527' ", " AND COB.FECHACOBRO = '20260527' "))
            Assert.Equal(5, Det(ds).Count)
            Fila(Det(ds)(0), "Campo4", "EFE", "Campo6", "0010010000910", "Numero3", 58400, "Numero4", 8)
            Fila(Det(ds)(1), "Campo4", "TAR", "Numero3", 36500, "Numero4", 5)
            ' The dollar cheque stays at 10 in its own currency instead of being converted back
            ' from guaranies.
            Fila(Det(ds)(2), "Campo7", "CH-99", "Campo15", "USD", "Numero3", 10, "Numero4", 10)
            ' Row 4 repeats the card figures from the receipt, beside the income's own lines.
            Fila(Det(ds)(4), "Campo4", "TAR", "Numero3", 36500, "Numero4", 5)
        End Sub)
    End Sub

    <Fact>
    Public Sub ChequesRecibidos_PorVencimiento()
        Dim ds = Correr(Function() inf.InfCajaChequesRecibidos("001", "001", "CL01", "CL01", "B01", "B01", "0", "0", Dia, Dia, "GS", "GS", "CASA MATRIZ", "CASA MATRIZ", "GOMEZ LUIS", "GOMEZ LUIS",
                                                               "BANCO NACIONAL", "BANCO NACIONAL", "EN CARTERA", "EN CARTERA", "GUARANIES", "GUARANIES", 1, "GS", "GUARANIES", 1, 0, "", "", "Sucursal", "", "CR.FECHAVCTO"))
        Fila(Det(ds)(0), "Campo1", "001", "Campo4", "EN CARTERA", "Campo5", "20/06/2026", "Campo12", Dia, "Campo8", "CH-77", "Campo10", "GOMEZ , LUIS", "Campo13", "LUIS GOMEZ", "Numero1", 40000, "Numero2", 40000)
        Fila(Cab(ds), "Campo2", "GS GUARANIES", "Campo3", "SUCURSAL", "Campo4", "001 CASA MATRIZ", "Campo12", Dia)
    End Sub

    <Fact>
    Public Sub ControlDeCarga_FacturasFormasDeCobroIngresosEgresosYTransferencias()
        Dim ds = Correr(Function() inf.infControlCargaMovimientosCaja("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, 0, CI, "", ""))
        ' Four detail rows for the day's invoice, its collection forms, and the income and
        ' expense.
        Assert.Equal(4, Det(ds).Count)
        Fila(Det(ds)(0), "Campo2", "CAJA01 - JUAN PEREZ", "Campo5", "FAC", "Campo6", "0010010000001", "Campo7", "GS", "Campo8", Dia, "Numero2", 100000, "Numero4", 100000, "Numero10", 1)
        Fila(Det(ds)(1), "Campo5", "EFE", "Campo7", "GS", "Numero2", 50000, "Numero10", 2)
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Campo4", "CAJA01", "Campo6", "GS")
        ds = Correr(Function() inf.infControlCargaMovimientosIngresoEgreso("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, CI, CE))
        Assert.Equal(2, Det(ds).Count)
        Fila(Det(ds)(0), "Campo3", "E01", "Campo6", "APORTE", "Numero3", 30000, "Numero5", 1)
        Fila(Det(ds)(1), "Campo6", "COMBUSTIBLE", "Numero4", 20000, "Numero5", 2)
        ' Range across both registers for the transfer day. The transfer amount appears in three
        ' numeric columns.
        ds = Correr(Function() inf.infControlTransferenciaCajas("CAJA01", "CAJA02", "21/05/2026", "21/05/2026", 1, "GS", "1", 0, "", " AND CE.FECHAMOVIMIENTO = '20260521' ", "CC1", "CC1"))
        Fila(Det(ds)(0), "Campo2", "CAJA01 - JUAN PEREZ", "Campo6", "TRANSFERENCIA", "Campo9", "GS", "Numero3", 5000, "Numero9", 5000, "Numero10", 5000)
        Fila(Cab(ds), "Campo2", "21/05/2026", "Campo25", "CC1")
    End Sub

    <Fact>
    Public Sub Extractos_SaldoAnteriorEnLaPrimeraLineaYEnCadaMovimiento()
        ' Both variants run through the same assertions.
        For Each extracto In {New Func(Of DataSet)(Function() inf.infExtractoCaja("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, CI & Caja1, CE & Caja1, " AND CI.FECINGRESO < '20260520' ", " AND CE.FECHAMOVIMIENTO < '20260520' ", Caja1)),
                              New Func(Of DataSet)(Function() inf.infExtractoCajaGalbefen("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, CI & Caja1, CE & Caja1, " AND CI.FECINGRESO < '20260520' ", " AND CE.FECHAMOVIMIENTO < '20260520' ", Caja1))}
            Dim ds = Correr(extracto)
            Assert.Equal(4, Det(ds).Count)
            ' The first line carries the 45000 opening balance before any movement.
            Fila(Det(ds)(0), "Campo2", "CAJA01 - JUAN PEREZ", "Numero5", 321, "Numero6", 45000)
            ' The movement lines repeat the opening balance in Numero6.
            Fila(Det(ds)(1), "Numero1", 1, "Numero3", 100000, "Numero6", 45000)
            Fila(Det(ds)(3), "Campo6", "COMBUSTIBLE", "Numero4", 20000, "Numero5", 2)
            Fila(Cab(ds), "Campo2", Dia, "Campo4", "CAJA01", "Numero2", 1)
        Next
        Dim saldo = Correr(Function() inf.infSaldoAnteriorCaja("CAJA01", "CAJA01", "TC1", "TC1", Dia, Dia, 1, "GS", "1", 0, CI, CE, " AND CI.FECINGRESO < '20260520' ", " AND CE.FECHAMOVIMIENTO < '20260520' ",
                                                               Caja1, " AND FECINGRESO = '20260520' ", "", "001", "001", "1.1.1", "1.1.1", "CC1", "CC1"))
        ' The opening-balance report gives a single line for CAJA01.
        Assert.Equal(1, Det(saldo).Count)
        Fila(Det(saldo)(0), "Campo30", "CAJA01 - JUAN PEREZ", "Campo25", "TC1 CAJA CHICA", "Numero1", 45000, "Numero2", 110000)
        Fila(Cab(saldo), "Campo7", "TC1", "Campo10", "001", "Campo14", "CC1")
    End Sub

    <Fact>
    Public Sub PlanillasDeRecaudacion()
        Dim ds = Correr(Function() inf.infPlanillaRecaudacionCaja("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, 1, " AND I.FECINGRESO = '20260520' ", ""))
        Assert.Equal(3, Det(ds).Count)
        Fila(Det(ds)(0), "Campo4", "CHE", "Campo6", "0010010000001", "Campo7", "CH-77", "Campo9", "BANCO NACIONAL", "Campo11", "GOMEZ LUIS", "Campo12", "V01", "Numero4", 40000)
        Fila(Det(ds)(1), "Campo4", "EFE", "Numero4", 50000)
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Campo4", "CAJA01")
        ds = Correr(Function() inf.infPlanillaRecaudacionCobranzaCaja("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, 1, " AND I.FECINGRESO = '20260520' ", " AND E.FECHAMOVIMIENTO = '20260520' ", " AND COB.FECHACOBRO = '20260520' "))
        Assert.Equal(5, Det(ds).Count)
        Fila(Det(ds)(0), "Campo3", "JUAN PEREZ", "Campo6", "0010010000010", "Campo9", "EFECTIVO", "Campo12", "V01", "Numero3", 150000)
        ' Row 1 shows the sale's cheque of 40000 under the cash-sale heading.
        Fila(Det(ds)(1), "Campo3", "VENTAS CONTADO", "Campo7", "CH-77", "Numero4", 40000)
        Fila(Det(ds)(4), "Campo4", "E01", "Numero4", 20000)
        ds = Correr(Function() inf.infPlanillaRecaudacionDescuentoConcedido(EMP, "EMPRESA PRUEBA", "CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, 1, " AND I.FECINGRESO = '20260520' ", "", " AND COB.FECHACOBRO = '20260520' "))
        Assert.Equal(4, Det(ds).Count)
        ' Numero3 and Numero6 both show the full 150000 collected.
        Fila(Det(ds)(0), "Campo3", "JUAN PEREZ", "Campo6", "0010010000010", "Campo9", "GOMEZ LUIS", "Campo11", "0010010000002 - 0010010000002", "Campo20", "COBRANZA", "Numero3", 150000, "Numero6", 150000)
        Fila(Det(ds)(1), "Campo4", "CHE", "Campo6", "0010010000001", "Campo20", "CONTADO u OTROS", "Numero4", 40000)
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Numero2", 1)
    End Sub

    <Fact>
    Public Sub CobroContadoYComposicion_EnLaMonedaDelInformeSinConvertir()
        ' Same day and register as the following dollar run, but the last argument is 0 here and 1
        ' there.
        Dim ds = Correr(Function() inf.infResumenCobroContado("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, CI, 0))
        Assert.Equal(3, Det(ds).Count)
        Fila(Det(ds)(0), "Campo3", "CHE", "Campo5", "GS", "Numero2", 40000)
        Fila(Det(ds)(2), "Campo5", "VIS", "Campo6", "VISA", "Campo7", "TAR", "Numero2", 10000)
        ' The dollar sale's 100 is reported in dollars unchanged in both numeric columns.
        Fila(Det(Correr(Function() inf.infResumenCobroContado("CAJA01", "CAJA01", "22/05/2026", "22/05/2026", 2, "USD", "7300", 2, " AND CI.FECINGRESO = '20260522' ", 1)))(0), "Campo5", "USD", "Numero1", 100, "Numero2", 100)
        ds = Correr(Function() inf.infComposicionMoneda("CAJA01", "CAJA01", "22/05/2026", "22/05/2026", 2, "USD", "7300", 2, " AND CI.FECINGRESO = '20260522' ", " AND CE.FECHAMOVIMIENTO = '20260522' "))
        Fila(Det(ds)(0), "Campo4", "COBRO DE FACTURAS CONTADO", "Campo5", "USD", "Numero1", 100, "Numero2", 100)
        ' The header repeats the chosen currency and the 7300 rate that was passed in.
        Fila(Cab(ds), "Campo6", "USD", "Numero2", 7300)
    End Sub

    <Fact>
    Public Sub RendicionRangoPorConceptoYEstadoDeCajas()
        ' The last filter limits the sales part to the report day.
        Dim ds = Correr(Function() inf.infPlanillaRendicionCaja("CAJA01", Dia, 1, "GS", "1", 0, CI, CE, " AND V.FECHAVENTA = '20260520' "))
        Assert.Equal(7, Det(ds).Count)
        Fila(Det(ds)(3), "Campo3", "FAC 0010010000002", "Campo4", "FAC 0010010000002 - GOMEZ LUIS", "Campo11", "2", "Numero2", 150000)
        Fila(Det(ds)(4), "Campo11", "3", "Numero1", 70000)
        Fila(Det(ds)(6), "Campo11", "5", "Campo13", "COMBUSTIBLE", "Numero2", 20000)
        Fila(Cab(ds), "Campo2", Dia, "Campo4", "CAJA01")
        ds = Correr(Function() inf.infRangoTotalConceptoCaja("CAJA01", "CAJA01", Dia, Dia, 1, "GS", "1", 0, 1, CI, CE))
        ' Six concept rows. The last one carries the 20000 expense in both amount columns.
        Assert.Equal(6, Det(ds).Count)
        Fila(Det(ds)(5), "Campo1", "2", "Campo3", "GASTOS VARIOS", "Numero3", 20000, "Numero4", 20000)
        ' Covers the two registers over two days, with income and expense limited to the second
        ' day.
        ds = Correr(Function() inf.infcajaestado("CAJA01", "CAJA02", "001", "002", Dia, "21/05/2026", 1, "", " AND CI.FECINGRESO <= '20260521' ", " AND CE.FECHAMOVIMIENTO <= '20260521' ", ""))
        Assert.Equal(3, Det(ds).Count)
        Fila(Det(ds).Cast(Of DataRow)().First(Function(r) r("Campo3").Equals("C")), "Campo4", "CAJA01", "Campo5", Dia, "Campo6", Dia)
        Fila(Cab(ds), "Campo4", "CAJA01", "Campo6", "001", "Campo7", "002")
        ' With "SI" and no date filters, a single row remains, for the other register.
        ds = Correr(Function() inf.infcajaestado("CAJA01", "CAJA02", "001", "002", Dia, "21/05/2026", 1, "", "", "", "SI"))
        Fila(Det(ds).Cast(Of DataRow)().Single(), "Campo3", "A", "Campo4", "CAJA02", "Campo8", "MARIA LOPEZ")
    End Sub

    <Fact>
    Public Sub ControlDeCarga_PagoEnLaMonedaDelIngresoConservaLosCentavos()
        ' Income and report are both in dollars, so 100.5 stays 100.5 with its cents.
        Dim ds = ConIngresoEnDolares(Function() inf.infControlCargaMovimientosCaja("CAJA01", "CAJA01", "23/05/2026", "23/05/2026", 2, "USD", "7300", 2, 2, " AND CI.FECINGRESO = '20260523' ", "", ""))
        Fila(Det(ds).Cast(Of DataRow)().Single(), "Campo5", "EFE", "Campo7", "USD", "Numero2", 100.5, "Numero3", 100.5)
    End Sub

    <Fact>
    Public Sub VueltoNulo_EnOtraMonedaCuentaComoCero()
        Dim ds = ConIngresoEnDolares(Function() inf.infRangoTotalConceptoCaja("CAJA01", "CAJA01", "23/05/2026", "23/05/2026", 1, "GS", "1", 0, 1, " AND CI.FECINGRESO = '20260523' ", " AND CE.FECHAMOVIMIENTO = '20260523' "))
        ' Converted to guaranies: 100.5×7300 = 733650, summed over every concept row.
        Assert.Equal(733650D, Det(ds).Cast(Of DataRow)().Sum(Function(r) CDec(r("Numero2"))))
        ds = ConIngresoEnDolares(Function() inf.infControlCargaMovimientosCaja("CAJA01", "CAJA01", "23/05/2026", "23/05/2026", 1, "GS", "1", 0, 2, " AND CI.FECINGRESO = '20260523' ", "", ""))
        ' The missing change amount shows as 0 rather than empty.
        Fila(Det(ds).Cast(Of DataRow)().Single(), "Numero4", 733650, "Numero8", 0)
    End Sub

    ''' <summary>Runs a report with income 6 of 23/05/2026 in CAJA01: 100,50 dollars paid in dollars, no change amount (NULL).</summary>
    Private Function ConIngresoEnDolares(informe As Func(Of DataSet)) As DataSet
        ' The INSERT gives no VUELTO, so the row has no change amount. The income is 100.5 dollars
        ' at a rate of 7300.
        bd.Ejecutar("INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, IMPORTE, FECINGRESO, FECGRA, CODFORCOBRO) " &
                    "VALUES (6, 0, 1, 10, 1, 2, 7300, 100.5, '20260523', '20260523', 1) INSERT INTO CAJAFORMACOBRO VALUES (1, 6, 1, 2, 7300, 1, 100.5)")
        Try
            Return Correr(informe)
        Finally
            ' Code 6 falls below the 900 range cleared by ConMovimientos, so this income is
            ' removed here, in Finally, after the report runs.
            bd.Ejecutar("DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = 6 DELETE FROM CAJAINGRESOS WHERE CODINGRESO = 6")
        End Try
    End Function
End Class
