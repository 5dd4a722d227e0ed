''' <summary>Collection reports for 20/05/2026: receipt 10 (150000 in three 50000 notes, settling sale 2),
''' voided receipts, daily/monthly summaries and values received.</summary>
<Collection("BD")>
Public Class CobranzasTests
    Inherits PruebaInforme
    ''' <summary>
    ''' These SQL fragments are appended to the reports' WHERE clauses: CB limits receipts by
    ''' FECHACOBRO and CI limits register income by FECINGRESO, both to 20/05/2026 in yyyymmdd form.
    ''' The leading AND and the spaces let them be concatenated as they are.
    ''' </summary>
    Private Const CB As String = " AND C.FECHACOBRO = '20260520' ", CI As String = " AND CI.FECINGRESO = '20260520' "

    Public Sub New(bd As BaseDeDatos)
        MyBase.New(bd)
    End Sub

    <Fact>
    Public Sub CobrosAnuladosYComprobantesAnulados()
        ' The row comes from COBROSANULADOS: number ...011 for 50000, collector C01, and client
        ' CL01 of ZONA NORTE.
        Dim ds = Correr(Function() inf.InfCobrosAnulados(1, "GUARANIES", 1, 0, "CL01", "GOMEZ LUIS", "CL01", "GOMEZ LUIS", "C01", "JUAN PEREZ", "C01", "JUAN PEREZ", Dia, Dia, 1, CB))
        Fila(Det(ds)(0), "Campo1", "EFECTIVO", "Campo7", "C01", "Campo11", "GS.", "Campo14", "REC", "Campo15", "0010010000011", "Campo16", "GOMEZ LUIS", "Campo17", "ZONA NORTE", "Numero1", 50000, "Numero4", 50000)
        Fila(Cab(ds), "Campo7", "GUARANIES", "Campo17", "GOMEZ LUIS", "Campo6", Dia)
        ' This is COMPROBANTEANULADO's entry for receipt number ...012, for 80000, listed under
        ' the RECIBO type.
        ds = Correr(Function() inf.infListadoComprobanteAnulado(Carpeta & "DsInforme.xsd", EMP, "EMPRESA PRUEBA", 1, "GS", "GUARANIES", 1, Dia, Dia, "C01", "C01", 0, ""))
        Fila(Det(ds)(0), "Campo1", "RECIBO", "Campo2", Dia, "Campo3", "REC", "Campo4", "0010010000012", "Campo8", "GOMEZ LUIS", "Numero1", 80000)
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Campo2", "GUARANIES", "Campo7", "C01")
    End Sub

    <Fact>
    Public Sub Rendiciones_FormasDeCobroBilletesYFacturas()
        Dim ds = Correr(Function() inf.InfRendicionCobranzas(1, "GUARANIES", 1, 0, "CL01", "GOMEZ LUIS", "", "", "C01", "JUAN PEREZ", "", "", Dia, Dia, 1, CB))
        Assert.Equal(3, Det(ds).Count)
        Fila(Det(ds)(0), "Campo1", "EFECTIVO", "Campo15", "0010010000010", "Numero1", 150000, "Numero4", 150000)
        ' DESGLOSEBILLETEDET for receipt 10 holds a quantity of 3 at 50000, printed as the text
        ' "3".
        Fila(Det(ds)(1), "Campo1", "BILLETE 50.000", "Campo2", "3")
        Fila(Det(ds)(2), "Campo6", "FAC", "Campo8", "0010010000002", "Campo9", Dia, "Numero2", 150000)
        Fila(Cab(ds), "Campo17", "Todos", "Campo19", "Todos", "Campo14", Dia)
        ' The filters are the same, but this variant leaves out the invoice row, so there are two
        ' rows.
        ds = Correr(Function() inf.InfRendicionCobranzasFormaCobro(1, "GUARANIES", 1, 0, "CL01", "GOMEZ LUIS", "", "", "C01", "JUAN PEREZ", "", "", Dia, Dia, 1, CB))
        Assert.Equal(2, Det(ds).Count)
        Fila(Det(ds)(0), "Campo1", "EFECTIVO", "Campo13", Dia, "Numero1", 150000, "Numero4", 150000)
        Fila(Det(ds)(1), "Campo1", "BILLETE 50.000", "Campo2", "3")
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Campo7", "GUARANIES")
    End Sub

    <Fact>
    Public Sub ResumenesDiarioYMensual()
        Dim ds = Correr(Function() inf.InfResumenCobranzasDiario(Dia, Dia, "", "", "", "", "", "", "GS", "GS", 1, "GS", 1, CB, 0))
        Fila(Det(ds)(0), "Campo1", Dia, "Campo2", "1.1.1", "Campo5", "GOMEZ LUIS", "Campo6", "C01", "Numero1", 150000)
        Fila(Cab(ds), "Campo2", Dia, "Campo12", "GS")
        ' The monthly summary groups rows by the month's name in Spanish, so 20/05 gives Mayo.
        ds = Correr(Function() inf.InfResumenCobranzasMensual(Dia, Dia, "", "", "", "", "", "", "GS", "GS", 1, "GS", 1, CB, 0))
        Fila(Det(ds)(0), "Campo1", "Mayo", "Campo3", "CAJA GENERAL", "Numero1", 150000)
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA")
    End Sub

    <Fact>
    Public Sub ResumenesDeValores_ContadoYCredito()
        ' This report takes both fragments: CI brings in ingreso 1's payment forms and CB brings
        ' in receipt 10.
        Dim ds = Correr(Function() inf.InfResumenValores(Dia, Dia, "C01", "C01", "GS", "GS", 1, "GS", 1, CI, CB, "", 0))
        Assert.Equal(3, Det(ds).Count)
        Fila(Det(ds)(0), "Campo2", "COBRO DE FACTURAS CONTADO", "Campo4", "CHE - CHEQUE", "Numero1", 40000)
        ' 3 notes × 50000 = 150000.
        Fila(Det(ds)(2), "Campo5", "50M", "Campo6", "BILLETE 50.000", "Numero1", 150000, "Numero2", 3, "Numero3", 50000, "Numero4", 150000)
        Fila(Cab(ds), "Campo6", "C01", "Campo12", "GS")
        ds = Correr(Function() inf.InfResumenValoresFormaCobro(Dia, Dia, "C01", "C01", "GS", "GS", 1, "GS", 1, CI, CB, "", 0))
        Assert.Equal(4, Det(ds).Count)
        ' CH-77 comes from CAJACHEQUESRECIBIDOS, drawn on bank B01 and due 20/06.
        Fila(Det(ds)(0), "Campo5", "BANCO NACIONAL", "Campo6", "CH-77", "Campo10", "20/06/2026", "Numero3", 40000)
        Fila(Det(ds)(2), "Campo4", "TAR - TARJETA", "Numero1", 10000)
        ' 250000 equals receipt 10's 150000 plus the 100000 paid on sale 1 at the register (50000
        ' + 40000 + 10000).
        Fila(Det(ds)(3), "Numero1", 150000, "Numero4", 150000, "Numero10", 250000, "Numero11", 250000)
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA")
    End Sub

    <Fact>
    Public Sub RendicionFormasDeCobro_SoloLosCobrosDelFiltro()
        ' 15/06: collector C01 takes 20000 cash from CL01 (receipt 14) and 30000 from CL03 (receipt 15), both credit collections.
        Dim cobro = "INSERT INTO COBRANZAS VALUES ({0}, 10, 1, 1, {1}, 2, '00100100000{0}', 1, 1, 1, 1, 1, '20260615', {2}, {2}, 0, 0, 1, 1, 1) INSERT INTO CAJAFACTURASCREDITO VALUES ({0}, {0}) "
        ' The template puts {0} in both the receipt code and the tail of its number, so 14 gives
        ' '0010010000014', and it links each receipt in CAJAFACTURASCREDITO; {1} is the client, 1
        ' for CL01 and 3 for CL03.
        bd.Ejecutar("INSERT INTO CLIENTES VALUES (3, 'CL03', 'SOSA', 'EVA', '80033333-3', '3456789', 'CALLE 3', '0983', 1000000, 1, 1, 1, 1, 0, 10) " &
            String.Format(cobro, 14, 1, 20000) & String.Format(cobro, 15, 3, 30000))
        ' Client CL01 is set both in the arguments and in the SQL fragment; only receipt 14's
        ' 20000 may appear, not CL03's 30000 taken on the same day by the same collector.
        Dim ds = Correr(Function() inf.InfRendicionCobranzasFormaCobro(1, "GUARANIES", 1, 0, "CL01", "GOMEZ LUIS", "CL01", "GOMEZ LUIS", "C01", "JUAN PEREZ", "", "", "15/06/2026", "15/06/2026", 1,
                                                                      " AND C.FECHACOBRO = '20260615' AND CL.NUMCLIENTE = 'CL01' "))
        Assert.Equal(1, Det(ds).Count)
        Fila(Det(ds)(0), "Campo1", "EFECTIVO", "Campo13", "15/06/2026", "Numero1", 20000, "Numero4", 20000)
    End Sub

    <Fact>
    Public Sub ResumenDeValoresFormaCobro_CobroEnVariosBilletesSumaUnaVez()
        ' Receipt 24 (27/05): 70000 cash in one note of 50000 and two of 10000.
        bd.Ejecutar("INSERT INTO COBRANZAS VALUES (24, 10, 1, 1, 1, 2, '0010010000024', 1, 1, 1, 1, 1, '20260527', 70000, 70000, 70000, 0, 1, 1, 1) " &
                    "INSERT INTO BILLETES VALUES (2, '10M', 'BILLETE 10.000') INSERT INTO DESGLOSEBILLETE VALUES (2, 24, 1, 1) INSERT INTO DESGLOSEBILLETEDETALLE VALUES (2, 1) " &
                    "INSERT INTO DESGLOSEBILLETEDET VALUES (2, 1, 1, 1, 50000) INSERT INTO DESGLOSEBILLETEDET VALUES (2, 1, 2, 2, 10000)")
        ' The Finally block removes these 27/05 rows and note 2 even when an assertion fails, so
        ' they do not outlive the test.
        Try
            Dim ds = Correr(Function() inf.InfResumenValoresFormaCobro("27/05/2026", "27/05/2026", "C01", "C01", "GS", "GS", 1, "GS", 1, " AND CI.FECINGRESO = '20260527' ", " AND C.FECHACOBRO = '20260527' ", "", 0))
            ' The breakdown has two lines, 1 × 50000 and 2 × 10000, yet each total must count
            ' 70000 once, not once for every note line.
            Assert.Equal(2, Det(ds).Count)
            Fila(Det(ds)(1), "Numero1", 70000, "Numero10", 70000, "Numero11", 70000)
        Finally
            bd.Ejecutar("DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = 2 DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = 2 " &
                        "DELETE FROM DESGLOSEBILLETE WHERE CODDESGLOSE = 2 DELETE FROM BILLETES WHERE CODBILLETE = 2 DELETE FROM COBRANZAS WHERE CODCOBRANZA = 24")
        End Try
    End Sub
End Class
