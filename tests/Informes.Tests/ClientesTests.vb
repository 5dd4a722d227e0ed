''' <summary>Client account statement (credit sale 2 settled by receipt 10, receipt 11 and its cheque pending
''' at 31/05) and the numbering control of the FAC invoices (number 3 missing).</summary>
<Collection("BD")>
Public Class ClientesTests
    Inherits PruebaInforme

    Public Sub New(bd As BaseDeDatos)
        MyBase.New(bd)
    End Sub

    <Fact>
    Public Sub ExtractoDeCuenta_FacturaCobroAnticipoYCheque()
        ' The cut-off of 31/05 takes in receipt 10 (20/05) and receipt 11 (25/05); the three rows
        ' are sale 2 with its settlement, receipt 11 left unapplied, and its cheque CH-88.
        Dim ds = Correr(Function() inf.InfExtractoCuentasClientesResumen("1", "GUARANIES", "1", "", "", "", "", "CL01", "GOMEZ LUIS", "CL01", "GOMEZ LUIS", "V01", "ANA", "V01", "ANA", "31/05/2026", 1, 1, 1, 0))
        Assert.Equal(3, Det(ds).Count)
        ' Sale 2's 150000 is matched by receipt 10's 150000, dated Dia.
        Fila(Det(ds)(0), "Campo1", "CL01", "Campo2", "GOMEZ LUIS", "Campo11", "0010010000002", "Numero1", 150000, "Numero3", 0, "Campo8", Dia, "Campo19", "0010010000010", "Numero4", 150000)
        Fila(Det(ds)(1), "Campo8", "25/05/2026", "Campo19", "0010010000011", "Numero4", 60000, "Numero6", 60000)
        ' Cheque CH-88 falls due on 30/06, after the cut-off, and is listed with the state EN
        ' CARTERA.
        Fila(Det(ds)(2), "Campo23", "30/06/2026", "Campo29", "CH-88", "Campo30", "EN CARTERA", "Numero7", 60000, "Numero10", 2)
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Campo28", "GUARANIES", "Campo29", "GS", "Campo7", "TODOS", "Campo8", "CON CHEQUE")
    End Sub

    <Fact>
    Public Sub SecuenciaDeFacturas_MarcaLaFaltante()
        ' The range is numbers 1 to 4 of series 001-001; the seed has sales 1, 2 and 4 only, so
        ' the report must generate number 3 as a gap.
        Dim ds = Correr(Function() inf.infControlSecuenciaFacturas("001", "001", Dia, Dia, " AND TC.NUMTIPOCOMPRO = 'FAC' ", "001-001", CInt(EMP), "0010010000001", "0010010000004"))
        Assert.Equal(4, Det(ds).Count)
        ' The state follows the seed's format arguments: sale 1 with MODALIDADPAGO 0 gives
        ' CONTADO, sale 2 with 1 gives CREDITO, and sale 4 with ESTADO 1 gives ANULADO.
        Fila(Det(ds)(0), "Campo4", "CONTADO", "Campo5", "FAC - 0010010000001")
        Fila(Det(ds)(1), "Campo4", "CREDITO", "Campo5", "FAC - 0010010000002")
        ' The gap row has no comprobante code, so its text is two spaces followed by the number.
        Fila(Det(ds)(2), "Campo4", "FALTANTE", "Campo5", "  0010010000003")
        Fila(Det(ds)(3), "Campo4", "ANULADO", "Campo5", "FAC - 0010010000004")
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Campo2", "CASA MATRIZ", "Campo4", "Del  20/05/2026 al 20/05/2026", "Campo5", "0010010000001", "Campo6", "001-001")
    End Sub

    <Fact>
    Public Sub ExtractoDeCuenta_CobroPosteriorAlCorteNoSeCuentaEnFacturaNiPagare()
        ' CL02: sale 6 (80000) and promissory note PG-1 (50000) of 01/06, both paid by receipt 13 of 10/06.
        bd.Ejecutar("INSERT INTO CLIENTES VALUES (2, 'CL02', 'ROJAS', 'ANA', '80022222-2', '2345678', 'CALLE 2', '0982', 1000000, 1, 1, 1, 1, 0, 10) " &
            "INSERT INTO VENTAS (CODVENTA, CODMONEDA, CODEMPRESA, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, COTIZACION1) VALUES (6, 1, 10, 2, 1, '0010010000006', '20260601', 1) " &
            "INSERT INTO FACTURACOBRAR VALUES (6, 1, 1, 10, '20260701', 80000, 0, '20260601') " &
            "INSERT INTO PAGARE VALUES (1, 2, 1, 1, 'PG-1', 1, '20260601', '20260701') INSERT INTO PAGARECUOTAS VALUES (1, 1, 50000, 0, '20260701') " &
            "INSERT INTO COBRANZAS VALUES (13, 10, 1, 1, 2, 2, '0010010000013', 1, 1, 1, 1, 1, '20260610', 130000, 130000, 0, 0, 1, 1, 1) " &
            "INSERT INTO FACTURAAFECTADA VALUES (2, 13, 1, 1, 6, 1, 80000) INSERT INTO FACTURAAFECTADA2 VALUES (13, 1, 1, 1, 1, 50000)")
        ' The cut-off of 05/06 lies between the documents' date of 01/06 and receipt 13's date of
        ' 10/06, so neither document shows a payment: an empty receipt number and zeros. The
        ' trailing fragment keeps CL01's seed rows out, leaving two rows.
        Dim ds = Correr(Function() inf.InfExtractoCuentasClientesResumen("1", "GUARANIES", "1", "", "", "", "", "CL02", "ROJAS ANA", "CL02", "ROJAS ANA", "V01", "ANA", "V01", "ANA", "05/06/2026", 1, 1, 0, 0, " AND C.NUMCLIENTE = 'CL02' "))
        Assert.Equal(2, Det(ds).Count)
        Fila(Det(ds)(0), "Campo11", "0010010000006", "Numero1", 80000, "Campo19", "", "Numero4", 0, "Numero5", 0)
        Fila(Det(ds)(1), "Campo11", "PG-1", "Numero1", 50000, "Campo19", "", "Numero4", 0, "Numero5", 0)
    End Sub

    <Fact>
    Public Sub SecuenciaDeFacturas_TimbradoDeCadaFacturaYDeLaFaltante()
        ' This sets the stamp on every company 10 sale and does not undo it, so later tests in
        ' this collection see it too.
        bd.Ejecutar("UPDATE VENTAS SET NROTIMBRADO = '12345678' WHERE CODEMPRESA = 10")
        Dim ds = Correr(Function() inf.infControlSecuenciaFacturas("001", "001", Dia, Dia, " AND TC.NUMTIPOCOMPRO = 'FAC' ", "001-001", CInt(EMP), "0010010000001", "0010010000004"))
        Assert.Equal(4, Det(ds).Count)
        ' All four rows must carry the stamp, including the FALTANTE row, which has no sale of its
        ' own.
        For Each r As DataRow In Det(ds)
            Fila(r, "Campo10", "12345678")
        Next
    End Sub

    <Fact>
    Public Sub SecuenciaDeFacturas_ConUnaSolaFechaCadaFacturaSeMideConSuFecha()
        ' 20/05/2026 lies after 30/04/2026 and before 01/06/2026.
        For Each fechas In {New String() {"30/04/2026", ""}, New String() {"", "01/06/2026"}}
            ' Only one bound is given on each pass; under either bound the three real invoices
            ' must get an empty Campo6.
            Dim ds = Correr(Function() inf.infControlSecuenciaFacturas("001", "001", fechas(0), fechas(1), " AND TC.NUMTIPOCOMPRO = 'FAC' ", "001-001", CInt(EMP), "0010010000001", "0010010000004"))
            Assert.Equal(4, Det(ds).Count)
            Fila(Det(ds)(0), "Campo4", "CONTADO", "Campo5", "FAC - 0010010000001", "Campo6", "")
            Fila(Det(ds)(1), "Campo4", "CREDITO", "Campo6", "")
            Fila(Det(ds)(2), "Campo4", "FALTANTE")
            Fila(Det(ds)(3), "Campo4", "ANULADO", "Campo6", "")
        Next
    End Sub
End Class
