''' <summary>Printouts of one document: receipts (amount in words, invoices settled), values count, cash transfer.</summary>
<Collection("BD")>
Public Class ImpresionesTests
    Inherits PruebaInforme

    Public Sub New(bd As BaseDeDatos)
        MyBase.New(bd)
    End Sub

    <Fact>
    Public Sub Recibo2_NotasEnLetrasYFacturaEnOnceLineas()
        ' Receipt 10 has one note line and one invoice, yet the print has 11 rows: it fills out a
        ' fixed number of lines, leaving the spare ones with empty values, as row 10 shows.
        Dim ds = Correr(Function() inf.impRecibo2(10))
        Assert.Equal(11, Det(ds).Count)
        ' 150000 is written in words ending with ".------"; the date is also in words, and the
        ' invoice shows its stamped number.
        Fila(Det(ds)(0), "Campo2", "( REC - 0010010000010 )", "Campo5", "20 DE MAYO DE 2026", "Campo6", "GOMEZ LUIS ( CL01 )", "Campo7", "80011111-1",
             "Campo9", "CIENTO CINCUENTA MIL.------", "Campo11", "BILLETE 50.000", "Numero1", 0, "Numero8", 150000, "Numero9", 150000,
             "Campo4", "GS", "Campo14", "20/05/26", "Campo16", "RA - 20/05/26", "Campo15", "FAC - 001-001-0000002", "Numero7", 150000)
        Fila(Det(ds)(10), "Campo1", "1", "Campo11", "")
    End Sub

    <Fact>
    Public Sub Recibo2_CobroSinMontoSeRepartePorIgualEntreSusValores()
        ' Receipt 12 is for 300000 and its three DEFINIDOS values are 0, so each line gets 300000
        ' / 3 = 100000, and the remark is printed in upper case.
        Dim ds = Correr(Function() inf.impRecibo2(12))
        For i = 0 To 2
            Fila(Det(ds)(i), "Campo12", "RETENCION", "Numero8", 100000, "Campo9", "TRESCIENTOS MIL.------")
        Next
        Assert.Equal("RET IVA", Det(ds)(0)("Campo11"))
    End Sub

    <Fact>
    Public Sub Recibo2_MasFacturasQueLineas()
        ' Receipt 23 (27/05) settles twelve instalments of sale 2 with one cash line.
        Dim datos = "INSERT INTO COBRANZAS VALUES (23, 10, 1, 1, 1, 2, '0010010000023', 1, 1, 1, 1, 1, '20260527', 78000, 78000, 78000, 0, 1, 1, 1) "
        For c = 1 To 12
            ' c = 1 to 12 gives codes 2 to 13 (after the seed's code 1), instalments 1 to 12 and
            ' amounts 1000 to 12000, which sum to 78 × 1000 = 78000, the receipt total.
            datos &= String.Format("INSERT INTO FACTURAAFECTADA VALUES ({0}, 23, 1, 1, 2, {1}, {1}000) ", c + 1, c)
        Next
        bd.Ejecutar(datos)
        Try
            Dim ds = Correr(Function() inf.impRecibo2(23))
            ' Twelve invoices exceed the eleven lines, and the print grows to twelve rows rather
            ' than dropping any.
            Assert.Equal(12, Det(ds).Count)
            Assert.Equal(78000D, Det(ds).Cast(Of DataRow)().Sum(Function(r) CDec(r("Numero7"))))
        Finally
            ' This removes receipt 23 even when an assertion fails, so the 27/05 summaries do not
            ' count it.
            bd.Ejecutar("DELETE FROM FACTURAAFECTADA WHERE CODCOBRANZA = 23 DELETE FROM COBRANZAS WHERE CODCOBRANZA = 23")
        End Try
    End Sub

    <Fact>
    Public Sub Recibo_EmpresaLogoYSonEnLetras()
        ' As Module1 creates it, with no company set: the receipt takes the company from its argument.
        Dim ds = Correr(Function() New TalnoTec.Informes().impRecibo(10, Carpeta, EMP))
        Dim r = Det(ds)(0)
        ' The full name and tax id come from EMPRESA row 10, not from inf's description; CASA
        ' CENTRAL shows branch 002's address and SUCURSAL shows branch 001's.
        Fila(r, "Campo2", "REC - 0010010000010", "Campo18", "EMPRESA PRUEBA SA", "Campo25", "80000001-1", "Campo21", "CASA CENTRAL: MCAL. LOPEZ 1",
             "Campo26", "SUCURSAL: AV. ESPANA 100", "Campo30", "C01 - JUAN PEREZ", "Campo9", "SON Gs. CIENTO CINCUENTA MIL.", "Campo28", "1,",
             "Campo12", "EFE", "Numero1", 0, "Numero8", 150000, "Numero9", 150000, "Campo15", "0010010000002", "Campo16", "RA - 20/05/26", "Numero7", 150000)
        ' These are the logo bytes 0x0A0B seeded for company 10.
        Assert.Equal(New Byte() {10, 11}, r("Imagen1"))
    End Sub

    <Fact>
    Public Sub Valores_TotalEnGuaraniesConCotizacionDeCompra()
        Dim ds = Correr(Function() inf.impValores(1))
        Fila(Det(ds)(0), "Campo2", "CAJA01", "Campo7", "INV-1", "Campo8", Dia, "Campo9", "EFE", "Campo11", "GS", "Numero2", 100000, "Numero3", 100000, "Numero4", 0)
        ' 830000 equals row 0's 100000 plus 100 × 7300, using the first of the two seeded rates
        ' rather than 7350.
        Fila(Det(ds)(1), "Campo11", "USD", "Numero2", 100, "Numero4", 7300, "Numero3", 830000)
        Assert.Equal("EMPRESA PRUEBA", Cab(ds)("Campo1"))
    End Sub

    <Fact>
    Public Sub TransferenciaCaja_OrigenYDestino()
        ' Egreso 2 took 5000 from CAJA01 on 21/05, and its ingreso 3 put the money into CAJA02.
        Dim ds = Correr(Function() inf.InfTransferenciaCaja("2", "10"))
        Fila(Det(ds)(0), "Campo1", "2", "Campo2", "21/05/2026", "Campo3", "CAJA01", "Campo5", "JUAN PEREZ", "Campo6", "CAJA02", "Campo8", "MARIA LOPEZ",
             "Campo11", "GS", "Campo17", "TRANSFERENCIA", "Numero1", 5000)
        Assert.Equal("EMPRESA PRUEBA", Cab(ds)("Campo1"))
    End Sub

    <Fact>
    Public Sub ImagenHex_JpegConMiniaturaYMarcadoresFueraDeByte()
        ' The converter is non-public, so it is reached by reflection and called with a hex
        ' string. The expected results show that the output runs from the first byte-aligned FFD8
        ' to the last FFD9, and that a "0x" prefix, any leading bytes and the trailing 00 are
        ' dropped.
        Dim aJpeg = GetType(TalnoTec.Informes).GetMethod("HexStringToJpegBytes", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' A preview thumbnail (FFD8 01 FFD9) inside the image, and trailing data after the image's own FFD9.
        Assert.Equal(New Byte() {&HFF, &HD8, &HFF, &HD8, 1, &HFF, &HD9, 2, &HFF, &HD9}, aJpeg.Invoke(inf, {"0xFFD8FFD801FFD902FFD900"}))
        ' Bytes AF FD 90 and 0F FD 8C hold FFD9 and FFD8 across two bytes, before and inside the image.
        Assert.Equal(New Byte() {&HFF, &HD8, &HF, &HFD, &H8C, &HFF, &HD9}, aJpeg.Invoke(inf, {"AFFD90FFD80FFD8CFFD9"}))
    End Sub
End Class
