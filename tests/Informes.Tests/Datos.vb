''' <summary>
''' Base of the report tests: company 10 with one branch, two cash registers, guaraní and dollar,
''' and the movements of 10/05/2026 (opening balance), 20/05/2026 (the reported day), 21/05 (a
''' transfer), 22/05 (a dollar sale), 25/05 and 26/05 (receipts), loaded once into the stand-in.
''' Each test makes a TalnoTec.Informes for company 10, as Module1's caller would.
''' </summary>
Public MustInherit Class PruebaInforme
    ''' <summary>
    ''' Dia is the reported day in the dd/MM/yyyy form the reports print; EMP is a Long, which is
    ''' why callers use CInt where a report wants an Integer.
    ''' </summary>
    Protected Const Dia As String = "20/05/2026", EMP As Long = 10
    ''' <summary>
    ''' xUnit builds a new test class instance for each test, so each test gets its own Informes set
    ''' to company 10, and changes to its properties do not carry over.
    ''' </summary>
    Protected ReadOnly inf As New TalnoTec.Informes With {.empCodigo = EMP, .empDescripcion = "EMPRESA PRUEBA"}
    ''' <summary>
    ''' This is the output folder with exactly one trailing backslash, whatever BaseDirectory ends
    ''' with; tests append DsInforme.xsd to it or pass it as the receipt's folder.
    ''' </summary>
    Protected Shared ReadOnly Carpeta As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "\"
    ''' <summary>The stand-in, for a test's own rows (dated after the sample days, so other reports do not see them).</summary>
    Protected ReadOnly bd As BaseDeDatos
    ''' <summary>
    ''' The flag is shared by every derived test class, so the seed runs once per process; xUnit
    ''' runs the classes of the BD collection one at a time, so no two constructors race on it.
    ''' </summary>
    Private Shared cargado As Boolean

    Protected Sub New(bd As BaseDeDatos)
        ' The fixture is stored before the early return, so instances built after the seed can
        ' still add their own rows.
        Me.bd = bd
        If cargado Then Return
        ' The flag is set before the inserts run, so if one insert fails the next test does not
        ' retry it.
        cargado = True
        ' Company 1 is seeded alongside company 10, so a report that ignored the company filter
        ' would pick up its rows. Company 10's logo column 0x0A0B is what the receipt test reads
        ' back as the bytes 10 and 11. Branch 2316 is company 10's second branch.
        bd.Ejecutar("INSERT INTO EMPRESA VALUES (1, 'OTRA EMPRESA', '80000002-2', 0x0101) " &
            "INSERT INTO EMPRESA VALUES (10, 'EMPRESA PRUEBA SA', '80000001-1', 0x0A0B) " &
            "INSERT INTO USUARIO VALUES (1, 'CAJERO1', 'x', 'ADMIN', 10) " &
            "INSERT INTO MONEDA VALUES (1, 'GS', 'GUARANIES', 'Gs.', 0, 1, 10) INSERT INTO MONEDA VALUES (2, 'USD', 'DOLARES', 'U$S', 1, 0, 10) " &
            "INSERT INTO COTIZACION VALUES (2, 10, 7300, 7350, '20260501') " &
            "INSERT INTO PAIS VALUES (1, 'PY', 'PARAGUAY', 10) INSERT INTO DEPARTAMENTO VALUES (1, '11', 'CENTRAL', 1, 10) " &
            "INSERT INTO CIUDAD VALUES (1, '01', 'LUQUE', 1) INSERT INTO ZONA VALUES (1, 'Z1', 'ZONA NORTE', 1, 10) " &
            "INSERT INTO SUCURSAL VALUES (1, '001', 'CASA MATRIZ', 'AV. ESPANA 100', '021-555', 1, 1, 10) " &
            "INSERT INTO SUCURSAL VALUES (2316, '002', 'CENTRAL', 'MCAL. LOPEZ 1', '021-600', 1, 1, 10) " &
            "INSERT INTO COBRADOR VALUES (1, 'C01', 'JUAN PEREZ', 1, 10) INSERT INTO COBRADOR VALUES (2, 'C02', 'MARIA LOPEZ', NULL, 10) " &
            "INSERT INTO PLANCUENTAS VALUES (1, '1.1.1', 'CAJA GENERAL', 10) INSERT INTO CENTROCOSTO VALUES (1, 'CC1', 'ADMINISTRACION') " &
            "INSERT INTO TIPOCAJA VALUES (1, 'TC1', 'CAJA CHICA', 1, 1, 10, '20260501') " &
            "INSERT INTO CAJA VALUES (1, 'CAJA01', 1, 1, 1, 1, 1, 1, 10, '20260501') INSERT INTO CAJA VALUES (2, 'CAJA02', 1, 2, 1, NULL, NULL, 1, 10, '20260501') " &
            "INSERT INTO TIPOEGRESO VALUES (1, 'E01', 'GASTOS VARIOS', 1, 1, 1, 10, '20260501') " &
            "INSERT INTO TIPOFORMACOBRO VALUES (1, 'EFE', 'EFECTIVO', NULL, 10) INSERT INTO TIPOFORMACOBRO VALUES (2, 'CHE', 'CHEQUE', NULL, 10) " &
            "INSERT INTO TIPOFORMACOBRO VALUES (3, 'TAR', 'TARJETA', NULL, 10) INSERT INTO TIPOFORMACOBRO VALUES (4, 'DEP', 'DEPOSITO', NULL, 10) " &
            "INSERT INTO TIPOFORMACOBRO VALUES (5, 'RET', 'RETENCION', NULL, 10) " &
            "INSERT INTO TIPOCOMPROBANTE VALUES (1, 'FAC', 'FACTURA', 0, 1, 0, 0, 0, 0, 0, 0, 0, 1, 10) " &
            "INSERT INTO TIPOCOMPROBANTE VALUES (2, 'REC', 'RECIBO', 0, 0, 1, 0, 0, 0, 0, 0, 0, NULL, 10) " &
            "INSERT INTO TIPOPAGO VALUES (1, 'P01', 'CONTADO', 1, '20260501', 1, 1, 10) " &
            "INSERT INTO TIPOCLIENTE VALUES (1, 'MINORISTA') INSERT INTO VENDEDOR VALUES (1, 'V01', 'ANA') " &
            "INSERT INTO CLIENTES VALUES (1, 'CL01', 'GOMEZ', 'LUIS', '80011111-1', '1234567', 'CALLE 1', '0981', 5000000, 1, 1, 1, 1, 0, 10) " &
            "INSERT INTO BANCO VALUES (1, 'B01', 'BANCO NACIONAL') INSERT INTO ESTADOCHEQUE VALUES (1, '0', 'EN CARTERA') " &
            "INSERT INTO BILLETES VALUES (1, '50M', 'BILLETE 50.000') INSERT INTO TIPOTARJETA VALUES (1, 'VIS', 'VISA', 10)")
        ' Sales: 1 cash, 2 credit (settled by receipt 10), 4 voided; number 3 is missing.
        Dim venta = "INSERT INTO VENTAS (CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, CODVENDEDOR, COTIZACION1, MODALIDADPAGO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO) VALUES ({0}, 1, 1, 10, 1, 1, 1, '001001000000{0}', '001-001-000000{0}', '20260520', 1, 1, {1}, {2}, 0, 0, 0, {3}) "
        ' In the sale template {0} fills the code and the tails of both numbers, so 2 gives
        ' '0010010000002' and '001-001-0000002'; {1} is MODALIDADPAGO, {2} TOTALEXENTA and {3}
        ' ESTADO. Only sale 2 gets a FACTURACOBRAR row, for 150000 due 20/06.
        bd.Ejecutar(String.Format(venta, 1, 0, 100000, 0) & String.Format(venta, 2, 1, 150000, 0) & String.Format(venta, 4, 0, 70000, 1) &
            "INSERT INTO FACTURACOBRAR VALUES (2, 1, 1, 10, '20260620', 150000, 0, '20260520')")
        ' Cash register: ingreso 1 (sale 1 paid 50000 cash, 40000 cheque, 10000 card), 2 (other income),
        ' egreso 1; earlier ingreso 4 / egreso 3 (opening balance 70000 - 25000); transfer 2 -> 3; dollar sale 5.
        Dim ingreso = "INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, IMPORTE, VUELTO, FECINGRESO, FECGRA, OBSERVACION, CODTIPOEGRESO, CODFORCOBRO) VALUES ({0}, {1}, 1, 10, {2}, {3}, {4}, {5}, 0, '{6}', '{6}', '{7}', 1, 1) "
        ' {5} is spliced in unquoted, so passing the text NULL produces an SQL NULL, while egreso
        ' 2 gets 3, the ingreso on the other register.
        Dim egreso = "INSERT INTO CAJAEGRESOS VALUES ({0}, {1}, 1, 1, 1, 1, {2}, '{3}', '{3}', '{4}', {5}, 10) "
        ' The ingreso arguments are code, TIPOINGRESO, register, currency, rate, amount, the date
        ' used for both FECINGRESO and FECGRA, and the remark; for example, ingreso 5 is 100 in
        ' currency 2 at 7300 on register 1. CAJAFORMACOBRO splits ingreso 1's 100000 into 50000
        ' cash, 40000 cheque and 10000 card.
        bd.Ejecutar(String.Format(ingreso, 1, 0, 1, 1, 1, 100000, "20260520", "") & String.Format(ingreso, 2, 1, 1, 1, 1, 30000, "20260520", "APORTE") &
            String.Format(ingreso, 3, 2, 2, 1, 1, 5000, "20260521", "") & String.Format(ingreso, 4, 1, 1, 1, 1, 70000, "20260510", "") &
            String.Format(ingreso, 5, 0, 1, 2, 7300, 100, "20260522", "") &
            String.Format(egreso, 1, 1, 20000, "20260520", "COMBUSTIBLE", "NULL") & String.Format(egreso, 2, 1, 5000, "20260521", "TRANSFERENCIA", 3) &
            String.Format(egreso, 3, 1, 25000, "20260510", "", "NULL") &
            "INSERT INTO CAJAFACTURASCOBRADAS VALUES (1, 1) INSERT INTO CAJAFACTURASCREDITO VALUES (10, 1) " &
            "INSERT INTO CAJAFORMACOBRO VALUES (1, 1, 1, 1, 1, 1, 50000) INSERT INTO CAJAFORMACOBRO VALUES (2, 1, 2, 1, 1, 1, 40000) " &
            "INSERT INTO CAJAFORMACOBRO VALUES (3, 1, 3, 1, 1, 1, 10000) INSERT INTO CAJAFORMACOBRO VALUES (1, 5, 1, 2, 7300, 1, 100) " &
            "INSERT INTO CAJACHEQUESRECIBIDOS VALUES (2, 1, 1, 'CH-77', 1, 1, 1, 1, 10, '20260620', 40000, 1, 1, '20260520', 'LUIS GOMEZ') " &
            "INSERT INTO CAJATARJETAS VALUES (3, 1, 1, '4111', 10000, 0, 1, 1, 1) " &
            "INSERT INTO CAJACIERRE VALUES (1, 1, '20260520 07:00', '20260520 18:00')")
        ' Receipts: 10 (cash, 3 notes of 50000, settles sale 2), 11 (cheque, 25/05), 12 (three withholdings without
        ' amount, 26/05); voided receipts ...011 (COBROSANULADOS) and ...012 (COMPROBANTEANULADO); values count 1.
        Dim cobro = "INSERT INTO COBRANZAS VALUES ({0}, 10, 1, 1, 1, 2, '00100100000{0}', 1, 1, 1, 1, {1}, '{2}', {3}, {3}, {3}, 0, 1, 1, {4}) "
        ' In the receipt template {0} is also appended to '00100100000', so codes must have two
        ' digits to make a 13-character number; {3} fills three amount columns at once. Receipt
        ' 12's three DEFINIDOS lines carry 0, which the receipt print splits evenly.
        bd.Ejecutar(String.Format(cobro, 10, 1, "20260520", 150000, 1) & String.Format(cobro, 11, 2, "20260525", 60000, 0) & String.Format(cobro, 12, 5, "20260526", 300000, 1) &
            "INSERT INTO DEFINIDOS VALUES (1, 12, 5, 1, 'ret iva', 0) INSERT INTO DEFINIDOS VALUES (2, 12, 5, 1, 'ret renta', 0) INSERT INTO DEFINIDOS VALUES (3, 12, 5, 1, 'ret otra', 0) " &
            "INSERT INTO DESGLOSEBILLETE VALUES (1, 10, 1, 1) INSERT INTO DESGLOSEBILLETEDETALLE VALUES (1, 1) INSERT INTO DESGLOSEBILLETEDET VALUES (1, 1, 1, 3, 50000) " &
            "INSERT INTO FACTURAAFECTADA VALUES (1, 10, 1, 1, 2, 1, 150000) INSERT INTO APLICACIONRECIBO VALUES (10, 1, '20260520', 150000, 1) " &
            "INSERT INTO CHEQUERECIBIDO VALUES (11, 1, 2, 1, 'CH-88', 1, 1, 1, 60000, '20260630', 'LUIS GOMEZ', 10) " &
            "INSERT INTO COBROSANULADOS VALUES (1, 1, 1, 2, 1, 1, 1, 10, '0010010000011', '20260520', 50000, 50000, 1, 1) " &
            "INSERT INTO COMPROBANTEANULADO VALUES (2, '20260520', 2, '0010010000012', 1, 1, 1, 80000, 1, 10) " &
            "INSERT INTO VALORES VALUES (1, 1, 2, 'INV-1', '20260520') INSERT INTO VALORESCONCEPTO VALUES (1, 1, 1, 1) INSERT INTO VALORESCONCEPTO VALUES (1, 1, 2, 2) " &
            "INSERT INTO VALORESDETALLE VALUES (1, 1, 1, 1, 'BILLETES', '', NULL, 2, 100000) INSERT INTO VALORESDETALLE VALUES (1, 1, 2, 1, 'DOLARES', '', NULL, 1, 100)")
    End Sub

    ''' <summary>Runs a report; a message box it shows (the reports' error path) fails the test with its text.</summary>
    Protected Shared Function Correr(informe As Func(Of DataSet)) As DataSet
        ' The report runs inside the Using block, so any message box it raises is recorded in
        ' Vistos and Dialogos is disposed even if the report throws.
        Using avisos As New Dialogos
            Dim ds = informe()
            ' On failure the captured texts are joined by line feeds, so the report's own error
            ' message appears in the test output.
            Assert.True(avisos.Vistos.Count = 0, String.Join(vbLf, avisos.Vistos))
            Return ds
        End Using
    End Function

    Protected Shared Function Det(ds As DataSet) As DataRowCollection
        ' The rows keep the report's order, which the tests rely on when they index by position.
        Return ds.Tables("Detalle").Rows
    End Function

    Protected Shared Function Cab(ds As DataSet) As DataRow
        ' A header table with no rows or several rows fails here instead of returning the wrong
        ' row.
        Assert.Equal(1, ds.Tables("Cabecera").Rows.Count)
        Return ds.Tables("Cabecera").Rows(0)
    End Function

    ''' <summary>Asserts the named columns of a row: ("Campo1", "X", "Numero1", 5, ...); numbers compare as Decimal.</summary>
    Protected Shared Sub Fila(fila As DataRow, ParamArray pares() As Object)
        ' pares alternates a column name and its expected value; an odd count makes pares(i + 1)
        ' throw.
        For i = 0 To pares.Length - 1 Step 2
            Dim valor = fila(CStr(pares(i)))
            ' A string expectation needs an equal String, so DBNull or a number fails it. Any
            ' other expectation is compared as Decimal, so 7300 matches a stored 7300.0, and
            ' DBNull fails the check instead of throwing in CDec.
            Dim igual = If(TypeOf pares(i + 1) Is String, Equals(pares(i + 1), valor), Not IsDBNull(valor) AndAlso CDec(valor) = CDec(pares(i + 1)))
            ' The message names the column and shows the actual value, then the expected one;
            ' DBNull prints as empty text.
            Assert.True(igual, pares(i) & ": " & valor.ToString() & " <> " & pares(i + 1).ToString())
        Next
    End Sub
End Class
