Imports System.IO
Imports System.Text
Imports MineNex

''' <summary>
''' MineNex.Ventas against the SQL Server stand-in. Each test makes its own rows from a base key k
''' (client k, products k+1..k+3, container k, budget k, DETPC IP "IPk", expedition point k \ 100), so
''' the tests share the database without touching each other's rows.
''' </summary>
<Collection("BD")>
Public Class VentasTests
    ''' <summary>
    ''' Database fixture that xUnit hands to every test in the "BD" collection. All seeding,
    ''' look-ups and counts below go through its Ejecutar and Valor.
    ''' </summary>
    Private ReadOnly bd As BaseDeDatos
    ''' <summary>
    ''' Shared because xUnit builds a new VentasTests for each test. The flag lets only the first
    ''' constructor insert the common reference rows, so later tests do not insert the same keys
    ''' again.
    ''' </summary>
    Private Shared baseCargada As Boolean
    ''' <summary>
    ''' Sale date of every Vender call. Its month decides which existing numbers count as taken in
    ''' the numbering test: one row falls in this month and one in the month before.
    ''' </summary>
    Private Shared ReadOnly Fecha As New Date(2024, 3, 15)

    Public Sub New(bd As BaseDeDatos)
        Me.bd = bd
        If baseCargada Then Return
        ' The flag is set before the insert runs, so if the insert throws, later constructors skip
        ' it rather than running it again.
        baseCargada = True
        ' Common rows every test relies on: company 1, currency 1, user 1 and sellers 1 and 2
        ' (CambiarDatos switches to 2). It also adds branches 1 and 2 (2 serves as the deposit),
        ' VAT row 1, and discount 1 of 5 (read back through ProductoDatos). Voucher types are 1
        ' electronic sale, 2 credit note and 3 preprinted sale. Payment forms 1 to 4 match the
        ' LINEA rows Vender pays with by default.
        bd.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, NOMCONTRIBUYENTE, RUCCONTRIBUYENTE) VALUES (1, 'EMPRESA DE PRUEBA', '80012345-6') " &
            "INSERT INTO MONEDA VALUES (1, 'GS', 'GUARANIES', 'Gs', 0, 1, 1) " &
            "INSERT INTO USUARIO VALUES (1, 'CAJERO', 'x', 'x', 1) " &
            "INSERT INTO VENDEDOR VALUES (1, '01', 'VENDEDOR UNO') INSERT INTO VENDEDOR VALUES (2, '02', 'VENDEDOR DOS') " &
            "INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (1, '001', 'CENTRAL', 1, 1) " &
            "INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (2, '002', 'DEPOSITO', 1, 1) " &
            "INSERT INTO IVA VALUES (1, 10, 1.1) INSERT INTO DESCUENTOPRODUCTO VALUES (1, 5) " &
            "INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, VENTAS, NCREDITO, ELECTRONICO, CODEMPRESA) VALUES (1, 'FCE', 'FACTURA ELECTRONICA', 1, 0, 1, 1) " &
            "INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, VENTAS, NCREDITO, ELECTRONICO, CODEMPRESA) VALUES (2, 'NCR', 'NOTA DE CREDITO', 0, 1, 0, 1) " &
            "INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, VENTAS, NCREDITO, ELECTRONICO, CODEMPRESA) VALUES (3, 'FAC', 'FACTURA PREIMPRESA', 1, 0, 0, 1) " &
            "INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO, CODEMPRESA) VALUES (1, 'EFE', 'EFECTIVO', 1) " &
            "INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO, CODEMPRESA) VALUES (2, 'CHE', 'CHEQUE', 1) " &
            "INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO, CODEMPRESA) VALUES (3, 'TAR', 'TARJETA', 1) " &
            "INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO, CODEMPRESA) VALUES (4, 'NC', 'NOTA DE CREDITO', 1) " &
            "INSERT INTO BANCO VALUES (1, '01', 'BANCO UNO') INSERT INTO TIPOTARJETA VALUES (1, 'VIS', 'VISA', 1)")
    End Sub

#Region "Builders"
    ''' <summary>A table of Object columns named in columnas, one row per array.</summary>
    Private Shared Function Tabla(columnas As String, ParamArray filas()() As Object) As DataTable
        Dim t As New DataTable
        ' Every column is typed Object so one table can carry text, numbers and dates the way the
        ' forms hand them over. Trim lets the column list be written with spaces after the commas.
        For Each c In columnas.Split(","c)
            t.Columns.Add(c.Trim(), GetType(Object))
        Next
        For Each f In filas
            ' Rows.Add fills columns in order from the array. A shorter array leaves the remaining
            ' columns DBNull, and a longer one throws. Calling Tabla with no rows gives an empty
            ' table that still has its columns, as the card, note and no-line cases use.
            t.Rows.Add(f)
        Next
        Return t
    End Function

    Private Shared Function Lineas(ParamArray filas()() As Object) As DataTable
        ' CodProducto, Cantidad, Lin; prices and costs as the sale form gives them ("1.234,5").
        Dim t = Tabla("CodProducto,Cantidad,Lin,CodMonedaProducto,CantidadBruta,CantidadMinima,CantidadEnvase,PrecioVentaBruto,PrecioVentaNeto,PrecioVentaLista,CostoPromedio,UltimoCosto,PorIva,PorDesc,PorcenComi")
        For Each f In filas
            ' Only product, quantity and line vary. Each line gets currency 1, a gross quantity
            ' equal to the quantity, 10% VAT and no discount. Prices and costs are text with a dot
            ' for thousands and a comma for decimals, so "7.500,5" is expected back as 7500.5 in
            ' VENTASDETALLE.
            t.Rows.Add(f(0), f(1), f(2), 1, f(1), "0", "0", "10.000", "10.000", "10.000", "7.500,5", "7.000", "10", "0", "0")
        Next
        Return t
    End Function

    ''' <summary>Client k, products k+1 (stock 10 at branch 1), k+2 (no stock control, no stock row),
    ''' k+3 (stock control, no stock row), container k tied to product k+1, budget k, DETPC "IPk".</summary>
    Private Sub Datos(k As Integer, Optional ultimo As Integer = 0, Optional sucursalDetpc As Integer = 1)
        ' Format slots: {0} is k, used for client, container, budget and counter IP; {1} to {3}
        ' are the three products; {4} is the starting counter value; {5} is the counter's branch.
        ' For k = 100 this makes client 100, products 101 to 103, stock 10 for product 101 at
        ' branches 1 and 2, and counter rows for voucher types 1 and 3 on IP100.
        bd.Ejecutar(String.Format(
            "INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, RUC, CLIENTEEXENTO, CODEMPRESA) VALUES ({0}, 'C{0}', 'PEREZ', 'JUAN', '1234567-8', 0, 1) " &
            "INSERT INTO PRODUCTOS (CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODIVA, CODDESCUENTO, ULTIMOCOSTO, ACTUALIZARSTOCK, CODIGOORIGINAL, CODFAMILIA, CODEMPRESA) VALUES ({1}, 'B{1}', 'ARTICULO {1}', 1, 1, 1, 7000, 1, 'O{1}', 1, 1) " &
            "INSERT INTO PRODUCTOS (CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODIVA, CODDESCUENTO, ULTIMOCOSTO, ACTUALIZARSTOCK, CODIGOORIGINAL, CODFAMILIA, CODEMPRESA) VALUES ({2}, 'B{2}', 'SERVICIO {2}', 1, 1, 1, 7000, 0, 'O{2}', 1, 1) " &
            "INSERT INTO PRODUCTOS (CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODIVA, CODDESCUENTO, ULTIMOCOSTO, ACTUALIZARSTOCK, CODIGOORIGINAL, CODFAMILIA, CODEMPRESA) VALUES ({3}, 'B{3}', 'ARTICULO {3}', 1, 1, 1, 7000, 1, 'O{3}', 1, 1) " &
            "INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL) VALUES ({1}, 1, 10, 10) " &
            "INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL) VALUES ({1}, 2, 10, 10) " &
            "INSERT INTO ENVASE VALUES ({0}, 'E{0}', 'CAJON', {1}) " &
            "INSERT INTO PRESUPUESTOVENTAS VALUES ({0}, 1, 'P{0}', 1, 1, {0}) " &
            "INSERT INTO PRESUPUESTOVENTASDETALLE (CODPRESUPUESTO, CODPRODUCTO, CANTIDAD, PRECIOVENTABRUTO, PRECIOVENTANETO, DESCUENTO, LINEANUMERO) VALUES ({0}, {1}, 2, 10000, 10000, 0, 1) " &
            "INSERT INTO DETPC VALUES (1, {5}, 'IP{0}', 1, {4}, 'TIMB{0}') " &
            "INSERT INTO DETPC VALUES (1, {5}, 'IP{0}', 3, {4}, 'TIMB{0}')", k, k + 1, k + 2, k + 3, ultimo, sucursalDetpc))
    End Sub

    ''' <summary>
    ''' Records through Insertar (or InsertarConDep when deposito is given) the sale of k: lines
    ''' k+1 x 2, k+2 x 1,5, k+3 x 4; one instalment; budget k; 3 containers k; cash receipt in till
    ''' 1 paid in cash, cheque, card and credit note (or only formas, when given). Point of expedition k, so its numbers are its own.
    ''' </summary>
    Private Function Vender(v As Ventas, k As Integer, Optional comprobante As Integer = 1, Optional deposito As String = Nothing,
                            Optional formas As DataTable = Nothing, Optional cheques As DataTable = Nothing, Optional codticket As Long = 0) As Long
        Dim detalles = Lineas({k + 1, "2", 1}, {k + 2, "1,5", 2}, {k + 3, "4", 3})
        ' One instalment of 50.000, read back as SALDOCUOTA 50000 and returned by
        ' DsRecorrerCuotas.
        Dim cuotas = Tabla("CUOTA,VENCIMIENTO,Importe", {1, New Date(2024, 4, 15), "50.000"})
        Dim presupuestos = Tabla("CODPRESUPUESTOVENTA", {k})
        Dim envases = Tabla("CodProducto,Lin,CodEnvase,Cantidad,Peso,ControlarPeso,ControlarStock,LOTE", {k + 1, 1, k, "3", "2,5", 0, 1, "L" & k})
        ' Card and credit-note tables start empty and are filled only along with the default
        ' payments. A caller's own formas therefore come with no card or note rows.
        Dim tarjetas = Tabla("linea,CODTARJETA,NUMERO")
        Dim notas = Tabla("linea,NUMERO")
        If formas Is Nothing Then
            formas = Tabla("LINEA,CODFORCOBRO,CODMONEDA,cotizacion1,cotizacion2,IMPORTE,NUMCAJA",
                           {1, 1, 1, "1", "1", "100.000", 1}, {2, 2, 1, "1", "1", "50.000", 1}, {3, 3, 1, "1", "1", "20.000", 1}, {4, 4, 1, "1", "1", "5.000", 1})
            If cheques Is Nothing Then cheques = Tabla("linea,CODBANCO,NUMERO,CODESTADO,VENCIMIENTO,LIBRADOR", {2, 1, "000" & k, 1, New Date(2024, 4, 30), "LIBRADOR " & k})
            ' For k = 100 the card number becomes 4111100; for k = 800 the note number becomes
            ' 9800.
            tarjetas.Rows.Add(3, 1, "4111" & k)
            notas.Rows.Add(4, "9" & k)
        End If
        ' Keys the payment table by LINEA, whether given or default, which lets a row be found by
        ' its line through Rows.Find.
        formas.PrimaryKey = {formas.Columns("LINEA")}
        ' With the caller's own payments and no cheques, an empty table with the cheque columns is
        ' still passed.
        If cheques Is Nothing Then cheques = Tabla("linea,CODBANCO,NUMERO,CODESTADO,VENCIMIENTO,LIBRADOR")
        ' Integer division gives each test its own point of expedition: k = 100 gives "001", 800
        ' gives "008" and 1500 gives "015". The asserted numbers put "001" first, then this point,
        ' then a seven-digit counter, so the first sale for k = 100 is 0010010000001.
        Dim punto = (k \ 100).ToString("000")
        If deposito Is Nothing Then
            ' "IP" & k selects the counter rows made by Datos. comprobante picks both the voucher
            ' type and the counter row (1 or 3). codticket, 0 unless given, ties the sale to a
            ' scale ticket.
            Return v.Insertar(1, 1, 1, 1, 1, "001", k, comprobante, "", "", Fecha, "1", "1", "0", "100000", "10000", "0", "0", 1, 0, "1",
                              detalles, cuotas, "0", "", "IP" & k, presupuestos, envases, 1, punto, "001", "1", "0", "0", "0", "", "0",
                              formas, tarjetas, cheques, notas, "0", "1", 7, codticket)
        End If
        ' deposito goes in both as text and as a number. The "7", "8" in place of Insertar's "",
        ' "0" come back as CODCHOFER 8 in the deposit test, and stock then moves at the deposit's
        ' branch instead of branch 1.
        Return v.InsertarConDep(deposito, CLng(deposito), 1, 1, 1, 1, "001", k, comprobante, "", "", Fecha, "1", "1", "0", "100000", "10000", "0", "0", 1, 0, "1",
                                detalles, cuotas, "0", "", "IP" & k, presupuestos, envases, 1, punto, "001", "1", "0", "0", "0", "7", "8",
                                formas, tarjetas, cheques, notas, "0", "1", 7, codticket)
    End Function

    ''' <summary>Runs accion and returns the titles of the boxes it opened (answered as they appear).</summary>
    Private Shared Function Avisos(accion As Action) As List(Of String)
        ' Using disposes the Dialogos instance even when accion throws, so the boxes it saw are
        ' read only after accion ends normally.
        Using cajas As New Dialogos
            accion()
            ' Each entry reads "title: text", and the part before the first ": " is kept. An entry
            ' with no ": " makes IndexOf return -1, and Substring then throws.
            Return cajas.Vistos.Select(Function(v) v.Substring(0, v.IndexOf(": "))).ToList()
        End Using
    End Function

    Private Function N(sql As String) As Decimal
        ' Convert.ToDecimal turns Nothing into 0 but throws on DBNull, so a SUM over no rows,
        ' which yields NULL, cannot be read through N.
        Return Convert.ToDecimal(bd.Valor(sql))
    End Function

    Private Function Stock(producto As Integer, Optional sucursal As Integer = 1) As Decimal
        Dim c = bd.Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = " & producto & " AND CODSUCURSAL = " & sucursal)
        ' -999 marks a missing stock row. It is kept apart from a real 0 and from the negative
        ' stock a sale leaves on a row it creates (-4 for k+3).
        Return If(c Is Nothing OrElse IsDBNull(c), -999D, Convert.ToDecimal(c))
    End Function

    Private Function Ingreso(codventa As Long) As Long
        ' The two-operand If replaces only Nothing with 0, not DBNull. A sale without a receipt
        ' therefore gives 0 only when Valor returns Nothing.
        Return Convert.ToInt64(If(bd.Valor("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = " & codventa), 0L))
    End Function

    Private Function Filas(tabla As String, donde As String) As Integer
        ' Table and condition are pasted into the SQL text; only literals from these tests reach
        ' it.
        Return CInt(N("SELECT COUNT(*) FROM " & tabla & " WHERE " & donde))
    End Function

    Private Function FilasCaja(ingreso As Long) As Integer
        ' Counts the rows of one receipt across the six cash tables. The default sale makes 1
        ' receipt, 4 payment lines, 1 cheque, 1 card, 1 note and 1 paid-invoice row, which is the
        ' 9 the delete tests compare with.
        Return Filas("CAJAINGRESOS", "CODINGRESO = " & ingreso) + Filas("CAJAFORMACOBRO", "CODINGRESO = " & ingreso) +
            Filas("CAJACHEQUESRECIBIDOS", "CODINGRESO = " & ingreso) + Filas("CAJATARJETAS", "CODINGRESO = " & ingreso) +
            Filas("CAJANOTACREDITO", "CODINGRESO = " & ingreso) + Filas("CAJAFACTURASCOBRADAS", "CODINGRESO = " & ingreso)
    End Function
#End Region

#Region "Record a sale"
    <Fact>
    Public Sub Insertar_GuardaCabeceraLineasStockCuotasEnvasesCajaYXml()
        Datos(100)
        Dim cod = Vender(New Ventas, 100)

        Assert.True(cod > 0)
        ' A counter at 0 plus one gives 0000001 after "001" and point "001", and the counter row
        ' is left at 1.
        Assert.Equal("0010010000001", bd.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = " & cod))
        ' Taken from the DETPC row of IP100 for voucher type 1.
        Assert.Equal("TIMB100", bd.Valor("SELECT NROTIMBRADO FROM VENTAS WHERE CODVENTA = " & cod))
        Assert.True(IsDBNull(bd.Valor("SELECT CODVEHICULO FROM VENTAS WHERE CODVENTA = " & cod)))
        Assert.Equal(1D, N("SELECT ULTIMO FROM DETPC WHERE IP = 'IP100' AND CODCOMPROBANTE = 1"))
        Assert.Equal(7.5D, N("SELECT SUM(CANTIDADVENTA) FROM VENTASDETALLE WHERE CODVENTA = " & cod))
        Assert.Equal(7500.5D, N("SELECT COSTOPROMEDIO FROM VENTASDETALLE WHERE LINEANUMERO = 1 AND CODVENTA = " & cod))
        ' Stock: moved at branch 1 for ACTUALIZARSTOCK = 1 (a row made for k+3), untouched for k+2.
        Assert.Equal(8D, Stock(101))
        ' k+1 goes from 10 to 10 − 2 = 8. k+3 had no stock row, so the sale creates one at 0 − 4.
        Assert.Equal(-4D, Stock(103))
        Assert.Equal(0, Filas("PRODUCTOSUCURSAL", "CODPRODUCTO = 102"))
        Assert.Equal(50000D, N("SELECT SALDOCUOTA FROM FACTURACOBRAR WHERE CODVENTA = " & cod))
        Assert.Equal(100D, N("SELECT CODPRESUPUESTO FROM VENTASPRESUPUESTO WHERE CODVENTA = " & cod))
        Assert.Equal(2.5D, N("SELECT PESO FROM VENTASENVASE WHERE CODVENTA = " & cod))
        ' The client had no row for container 100, so the three containers start it at 3.
        Assert.Equal(3D, N("SELECT CANTIDAD FROM ENVASECLIENTE WHERE CODCLIENTE = 100 AND CODENVASE = 100"))
        Dim ing = Ingreso(cod)
        Assert.Equal(100000D, N("SELECT IMPORTE FROM CAJAINGRESOS WHERE CODINGRESO = " & ing))
        Assert.Equal(175000D, N("SELECT SUM(IMPORTE) FROM CAJAFORMACOBRO WHERE CODINGRESO = " & ing))
        Assert.Equal(50000D, N("SELECT IMPORTE FROM CAJACHEQUESRECIBIDOS WHERE CODFORMACOBRO = 2 AND CODINGRESO = " & ing))
        Assert.Equal("4111100", bd.Valor("SELECT NUMTARJETA FROM CAJATARJETAS WHERE CODINGRESO = " & ing))
        ' The credit-note payment is stored against voucher type 2, the credit-note type from the
        ' constructor.
        Assert.Equal(2D, N("SELECT CODCOMPROBANTE FROM CAJANOTACREDITO WHERE CODINGRESO = " & ing))
        ' Voucher type 1 is electronic, so the sale's XML is built at insert. The preprinted type
        ' 3 in the next test leaves XML_DATA null.
        Assert.Contains("<DE Id=", CStr(bd.Valor("SELECT XML_DATA FROM VENTAS WHERE CODVENTA = " & cod)))
    End Sub

    <Fact>
    Public Sub InsertarConDep_SaltaNumerosDelMesYMueveStockDelDeposito()
        Datos(200, ultimo:=44, sucursalDetpc:=2)
        ' 45 is taken this month (skipped); 46 only in February (free in March).
        bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, ESTADO) VALUES (200000, 1, 3, '0010020000045', '02/03/2024', 0) " &
                    "INSERT INTO VENTAS (CODVENTA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, ESTADO) VALUES (200001, 1, 3, '0010020000046', '15/02/2024', 0) " &
                    "INSERT INTO ENVASECLIENTE VALUES (200, 200, 2, GETDATE())")
        ' One payment row with a budget: the receipt takes that row.
        Dim cod = Vender(New Ventas, 200, comprobante:=3, deposito:="2",
                         formas:=Tabla("LINEA,CODFORCOBRO,CODMONEDA,cotizacion1,cotizacion2,IMPORTE,NUMCAJA", {1, 1, 1, "1", "1", "110.000", 1}))

        Assert.True(cod > 0)
        ' Counter 44 + 1 = 45 is taken by a sale this month, so numbering moves on to 46. The sale
        ' from the previous month does not block 46.
        Assert.Equal("0010020000046", bd.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = " & cod))
        ' The counter ends at the number actually used, 46, not at 45.
        Assert.Equal(46D, N("SELECT ULTIMO FROM DETPC WHERE IP = 'IP200' AND CODCOMPROBANTE = 3"))
        Assert.Equal(2D, N("SELECT CODDEPOSITO FROM VENTAS WHERE CODVENTA = " & cod))
        Assert.Equal(8D, N("SELECT CODCHOFER FROM VENTAS WHERE CODVENTA = " & cod))
        Assert.Equal(10D, Stock(201, 1))
        ' Stock is taken only at deposit branch 2, 10 − 2 = 8, while branch 1 stays at 10.
        Assert.Equal(8D, Stock(201, 2))
        ' The 2 already held plus the 3 sold give 5.
        Assert.Equal(5D, N("SELECT CANTIDAD FROM ENVASECLIENTE WHERE CODCLIENTE = 200 AND CODENVASE = 200"))
        Assert.Equal(110000D, N("SELECT IMPORTE FROM CAJAINGRESOS WHERE CODINGRESO = " & Ingreso(cod)))
        ' Type 3 is not electronic, so no XML is stored.
        Assert.True(IsDBNull(bd.Valor("SELECT XML_DATA FROM VENTAS WHERE CODVENTA = " & cod)))
    End Sub

    <Fact>
    Public Sub Insertar_SinContadorDelTerminalNumeraDesdeUno()
        Datos(1500)
        ' No counter row for this terminal: its numbers start at 1.
        bd.Ejecutar("DELETE FROM DETPC WHERE IP = 'IP1500'")
        Dim cod As Long
        ' Point "015" with no counter row: the first sale through Insertar gets number 1 and opens
        ' no box.
        Assert.Empty(Avisos(Sub() cod = Vender(New Ventas, 1500, comprobante:=3)))
        Assert.Equal("0010150000001", bd.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = " & cod))
        ' The next sale, through InsertarConDep on deposit 1, gets 2, following the first even
        ' with no counter row.
        Assert.Empty(Avisos(Sub() cod = Vender(New Ventas, 1500, comprobante:=3, deposito:="1")))
        Assert.Equal("0010150000002", bd.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = " & cod))
    End Sub

    <Fact>
    Public Sub Insertar_ErrorAMitadDeshaceTodoYDevuelveCero()
        Datos(300)
        ' The cheque names payment line 9, which does not exist: it fails after header, lines and stock.
        Dim cod As Long = -1
        Dim titulos = Avisos(Sub() cod = Vender(New Ventas, 300, cheques:=Tabla("linea,CODBANCO,NUMERO,CODESTADO,VENCIMIENTO,LIBRADOR", {9, 1, "1", 1, Fecha, "X"})))

        Assert.Equal(0L, cod)
        ' The failure is reported in exactly one box.
        Assert.Single(titulos)
        Assert.Equal(0, Filas("VENTAS", "CODCLIENTE = 300"))
        Assert.Equal(0, Filas("VENTASDETALLE", "CODPRODUCTO IN (301, 302, 303)"))
        ' Stock of k+1 is back to 10, and the row the sale created for k+3 is gone too.
        Assert.Equal(10D, Stock(301))
        Assert.Equal(0, Filas("PRODUCTOSUCURSAL", "CODPRODUCTO = 303"))
        Assert.Equal(0, Filas("ENVASECLIENTE", "CODCLIENTE = 300"))
        ' The counter stays at 0, so the failed sale uses up no number.
        Assert.Equal(0D, N("SELECT ULTIMO FROM DETPC WHERE IP = 'IP300' AND CODCOMPROBANTE = 1"))
    End Sub
#End Region

#Region "Undo a sale"
    <Fact>
    Public Sub Eliminar_ConEstado0DevuelveStockYEnvasesYBorraCaja_ConOtroEstadoSoloLaVenta()
        Datos(400)
        Dim v As New Ventas
        Dim cod = Vender(v, 400)
        Dim ing = Ingreso(cod)
        ' A failure (a quantity that is not a number) rolls back the cash rows it had already deleted.
        Assert.False(v.Eliminar(cod, 1, Tabla("CodProducto,Cantidad", {401, "x"}), v.DsRecorrerCuotas(cod), 1, 1, "1", "1", "", 1, 1, "", "", 400, 0))
        ' All nine cash rows are back after the failed delete.
        Assert.Equal(9, FilasCaja(ing))

        ' The result is discarded. It is called on v before each delete in this test, and the
        ' client's containers are then back to 0.
        v.DsRecorrerEnvase(cod)
        ' With 0 as last argument, the sale and all its rows are deleted, and stock, containers,
        ' instalments and cash are reversed.
        Assert.True(v.Eliminar(cod, 1, v.DsRecorrerDetalle(cod), v.DsRecorrerCuotas(cod), 1, 1, "1", "1", "", 1, 1, "", "", 400, 0))
        Assert.Equal(0, FilasCaja(ing))
        Assert.Equal(0, Filas("VENTAS", "CODVENTA = " & cod) + Filas("VENTASDETALLE", "CODVENTA = " & cod) + Filas("VENTASENVASE", "CODVENTA = " & cod) +
                        Filas("FACTURACOBRAR", "CODVENTA = " & cod) + Filas("VENTASPRESUPUESTO", "CODVENTA = " & cod))
        ' 8 + 2 = 10 for k+1; the row made for k+3 goes from -4 back to 0.
        Assert.Equal(10D, Stock(401))
        Assert.Equal(0D, Stock(403))
        Assert.Equal(0D, N("SELECT CANTIDAD FROM ENVASECLIENTE WHERE CODCLIENTE = 400"))

        Dim cod2 = Vender(v, 400)
        v.DsRecorrerEnvase(cod2)
        ' With 1 as last argument, only the sale, its lines and containers are deleted. Stock
        ' stays at 8, and the instalment and the nine cash rows remain.
        Assert.True(v.Eliminar(cod2, 1, v.DsRecorrerDetalle(cod2), v.DsRecorrerCuotas(cod2), 1, 1, "1", "1", "", 1, 1, "", "", 400, 1))
        Assert.Equal(0, Filas("VENTAS", "CODVENTA = " & cod2) + Filas("VENTASDETALLE", "CODVENTA = " & cod2) + Filas("VENTASENVASE", "CODVENTA = " & cod2))
        Assert.Equal(8D, Stock(401))
        Assert.Equal(1, Filas("FACTURACOBRAR", "CODVENTA = " & cod2))
        Assert.Equal(9, FilasCaja(Ingreso(cod2)))
    End Sub

    <Fact>
    Public Sub EliminarConDep_DevuelveElStockAlDeposito()
        Datos(500, sucursalDetpc:=2)
        Dim v As New Ventas
        Dim cod = Vender(v, 500, deposito:="2")
        Assert.Equal(8D, Stock(501, 2))
        v.DsRecorrerEnvase(cod)

        ' The first argument is the deposit the stock goes back to: 8 + 2 = 10 at branch 2, with
        ' branch 1 left at 10.
        Assert.True(v.EliminarConDep(2, cod, 1, v.DsRecorrerDetalle(cod), v.DsRecorrerCuotas(cod), 1, 1, "1", "1", "", 1, 1, "", "", 500, 0))
        Assert.Equal(10D, Stock(501, 2))
        Assert.Equal(10D, Stock(501, 1))
        ' The paid-invoice link in CAJAFACTURASCOBRADAS is removed along with the sale.
        Assert.Equal(0, Filas("VENTAS", "CODVENTA = " & cod) + Filas("FACTURACOBRAR", "CODVENTA = " & cod) + Filas("CAJAFACTURASCOBRADAS", "CODVENTA = " & cod))
        Assert.Equal(0D, N("SELECT CANTIDAD FROM ENVASECLIENTE WHERE CODCLIENTE = 500"))
    End Sub

    <Fact>
    Public Sub Eliminar_DevuelveStockSoloALosProductosQueLoControlan_SinLineasBorraIgual()
        Datos(1400)
        ' k+2 has no stock control but has a stock row, which no delete may move.
        bd.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL) VALUES (1402, 1, 10, 10)")
        Dim v As New Ventas
        Dim cod = Vender(v, 1400)
        ' The lines read back include k+2, whose stock row must still hold 10 afterwards.
        Assert.True(v.Eliminar(cod, 1, v.DsRecorrerDetalle(cod), v.DsRecorrerCuotas(cod), 1, 1, "1", "1", "", 1, 1, "", "", 1400, 0))
        Assert.Equal(10D, Stock(1402))
        ' An untracked first line does not keep the tracked ones from getting their stock back.
        cod = Vender(v, 1400)
        ' Deposit 1, with the untracked 1402 as first line: 1401 still goes from 8 back to 10.
        Assert.True(v.EliminarConDep(1, cod, 1, Tabla("CodProducto,Cantidad", {1402, "1,5"}, {1401, "2"}), v.DsRecorrerCuotas(cod), 1, 1, "1", "1", "", 1, 1, "", "", 1400, 0))
        Assert.Equal(10D, Stock(1401))
        ' With no lines given the sale is still deleted.
        cod = Vender(v, 1400)
        ' An empty lines table that keeps its columns.
        Assert.True(v.Eliminar(cod, 1, Tabla("CodProducto,Cantidad"), v.DsRecorrerCuotas(cod), 1, 1, "1", "1", "", 1, 1, "", "", 1400, 0))
        Assert.Equal(0, Filas("VENTAS", "CODVENTA = " & cod))
    End Sub

    <Fact>
    Public Sub Anular_MarcaLaVentaQuitaCajaYCuotasYDevuelveStockYEnvases()
        Datos(600)
        ' k+2 gets a stock row although it has no stock control, so Anular must leave it at 10.
        bd.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL) VALUES (602, 1, 10, 10)")
        Dim v As New Ventas
        Dim cod = Vender(v, 600)
        Dim ing = Ingreso(cod)

        ' The container rows are passed in from DsRecorrerEnvase, and the last argument "3"
        ' becomes CODMOTIVO.
        Assert.True(v.Anular(cod, 1, v.DsRecorrerDetalle(cod), v.DsRecorrerCuotas(cod), v.DsRecorrerEnvase(cod), 1, 1, "", 1, "1", "1", "", 600, "", "", 1, "3"))
        ' ESTADO 1 marks the sale voided while the row itself stays.
        Assert.Equal(1D, N("SELECT ESTADO FROM VENTAS WHERE CODVENTA = " & cod))
        Assert.Equal(3D, N("SELECT CODMOTIVO FROM VENTAS WHERE CODVENTA = " & cod))
        Assert.Equal(3, Filas("VENTASDETALLE", "CODVENTA = " & cod))
        Assert.Equal(0, FilasCaja(ing) + Filas("FACTURACOBRAR", "CODVENTA = " & cod) + Filas("VENTASPRESUPUESTO", "CODVENTA = " & cod))
        ' Lines go back (8 + 2), and the 3 containers back to their product k+1.
        Assert.Equal(13D, Stock(601))
        ' The row made for k+3 goes from -4 + 4 back to 0.
        Assert.Equal(0D, Stock(603))
        Assert.Equal(10D, Stock(602))
        Assert.Equal(0D, N("SELECT CANTIDAD FROM ENVASECLIENTE WHERE CODCLIENTE = 600"))
    End Sub

    <Fact>
    Public Sub CambiarDatos_CambiaFechaOVendedor_FechaInvalidaNoCambiaNada()
        Datos(700)
        Dim v As New Ventas
        Dim cod = Vender(v, 700)

        ' The date arrives as day/month/year text and replaces FECHAVENTA.
        Assert.True(v.CambiarDatos(cod, 1, 1, 1, "", 1, "1", "1", "", "", "", 1, 1, "20/03/2024", 0, 0))
        Assert.Equal(New Date(2024, 3, 20), CDate(bd.Valor("SELECT FECHAVENTA FROM VENTAS WHERE CODVENTA = " & cod)))
        ' An empty date with 2 and 1 as last arguments changes only the seller, to seller 2 from
        ' the constructor rows.
        Assert.True(v.CambiarDatos(cod, 1, 1, 1, "", 1, "1", "1", "", "", "", 1, 1, "", 2, 1))
        Assert.Equal(2D, N("SELECT CODVENDEDOR FROM VENTAS WHERE CODVENTA = " & cod))
        ' Text that is not a date makes CambiarDatos return False, and the date set before stays.
        Assert.False(v.CambiarDatos(cod, 1, 1, 1, "", 1, "1", "1", "", "", "", 1, 1, "no es fecha", 0, 0))
        Assert.Equal(New Date(2024, 3, 20), CDate(bd.Valor("SELECT FECHAVENTA FROM VENTAS WHERE CODVENTA = " & cod)))
    End Sub
#End Region

#Region "Look-ups"
    <Fact>
    Public Sub Consultas_DevuelvenLaVentaSusLineasCobrosCuotasPresupuestosEnvasesYProductos()
        Datos(800)
        ' Product 801 gets prices in lists 1 and 2. A table of its own, PRIORIDADPRUEBA, has
        ' values padded with spaces for OrdenPrioridad to read.
        bd.Ejecutar("INSERT INTO PRECIO VALUES (801, 1, 1, 1, 11000, 1, 1) INSERT INTO PRECIO VALUES (801, 2, 1, 1, 12000, 1, 2) " &
                    "CREATE TABLE PRIORIDADPRUEBA (CODPRI NUMERIC(18), NUMPRI VARCHAR(10), DESPRI VARCHAR(50), ORDEN INT, CODEMPRESA NUMERIC(18)) " &
                    "INSERT INTO PRIORIDADPRUEBA VALUES (1, 'A  ', 'PRIMERA  ', 1, 1) INSERT INTO PRIORIDADPRUEBA VALUES (2, 'B', 'SEGUNDA', 2, 1)")
        Dim v As New Ventas
        Dim cod = Vender(v, 800)
        ' A bare sale in state 5 with a higher code; the first row of DsRecorrerCodigo(1, 1) must
        ' still be cod.
        bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, ESTADO, TIPOPRECIO) VALUES (" & (cod + 500000) & ", 1, 5, 1)")
        Dim ing = Ingreso(cod)

        Dim codigos = v.DsRecorrerCodigo(1, 1)
        Assert.Equal(cod, Convert.ToInt64(codigos.Rows(0)("CODVENTA")))
        Dim cab = v.DsRecorrerDescripcion(cod).Rows(0)
        ' APELLIDO and NOMBRE joined with a comma.
        Assert.Equal("PEREZ, JUAN", cab("NOMBRECLIENTE"))
        Assert.Equal("15/03/2024", cab("FECHAVENTA"))
        ' The sum of the four default payments, 175000.
        Assert.Equal(175000D, Convert.ToDecimal(cab("IMPORTECOBRO")))
        Dim lineas = v.DsRecorrerDetalle(cod)
        ' Lines come back in line order, so row 1 is the 1,5 of k+2.
        Assert.Equal({801D, 802D, 803D}, lineas.Rows.Cast(Of DataRow).Select(Function(r) Convert.ToDecimal(r("CODPRODUCTO"))))
        Assert.Equal(1.5D, Convert.ToDecimal(lineas.Rows(1)("CANTIDAD")))
        Assert.Equal(2D, Convert.ToDecimal(v.DsRecorrerDetalle(800, 1).Rows(0)("CANTIDAD")))
        ' Payment forms come back in LINEA order as their short codes.
        Assert.Equal({"EFE", "CHE", "TAR", "NC"}, v.DsRecorrerFormasCobro(ing).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NUMFORCOBRO"))))
        Assert.Equal("30/04/2024", v.DsRecorrerCheque(ing).Rows(0)("VENCIMIENTO"))
        Assert.Equal("VISA", v.DsRecorrerTarjeta(ing).Rows(0)("DESTARJETA"))
        ' "9" & 800 as given by Vender.
        Assert.Equal("9800", CStr(v.DsRecorrerNotaCredito(ing).Rows(0)("NUMNOTACREDITO")))
        Assert.Equal(50000D, Convert.ToDecimal(v.DsRecorrerCuotas(cod).Rows(0)("IMPORTE")))
        Assert.Equal("P800", v.DsRecorrerPresupuestoVenta(cod).Rows(0)("NUMPRESUPUESTO"))
        Assert.Equal(7.5D, Convert.ToDecimal(v.DsRecorrerEnvase(cod).Rows(0)("SUBTOTAL")))
        Dim producto = v.ProductoDatos(801).Rows(0)
        Assert.Equal("ARTICULO 801", producto("DESPRODUCTO"))
        ' Product 801 has CODDESCUENTO 1, the discount of 5 from the constructor.
        Assert.Equal(5D, Convert.ToDecimal(producto("PORCENTAJEDESCUENTO")))
        Assert.Equal(1, v.ProductoPrecio(801, 1, 1).Rows.Count)
        ' With 1 as third argument one price row comes back; with 0 both lists do.
        Assert.Equal(2, v.ProductoPrecio(801, 1, 0).Rows.Count)
        ' Branch stock after the sale, 10 − 2. Product 802 has no row and reads 0.
        Assert.Equal(8D, v.ProductoSucursal(801, 1))
        Assert.Equal(0D, v.ProductoSucursal(802, 1))
        Dim prioridad = v.OrdenPrioridad("CODPRI", "NUMPRI", "DESPRI", "PRIORIDADPRUEBA", 1)
        ' Two rows are inserted and one comes back, with the trailing spaces of 'PRIMERA  ' gone.
        Assert.Equal("PRIMERA", Assert.Single(prioridad.Rows.Cast(Of DataRow))("DESPRI"))
        Dim estado = v.DtVentas(cod).Rows(0)
        Assert.Equal("0010080000001", estado("NUMVENTA"))
        ' A sale that was never voided reads motive 0.
        Assert.Equal(0, Convert.ToInt32(estado("CODMOTIVO")))
    End Sub
#End Region

#Region "Scale tickets"
    <Fact>
    Public Sub Balanza_GuardaElTicketConCodigoLibreLoLeeYLaVentaLoMarca()
        Datos(900)
        ' Codes 90000 (header) and 90001 (line) are already used across the two ticket tables, and
        ' the new header is expected at 90002.
        bd.Ejecutar("INSERT INTO PRECIO VALUES (901, 2, 1, 1, 10000, 1, 1) " &
                    "INSERT INTO VENTASBALCABEZERA (CODTICKET, NUMTICKET) VALUES (90000, 'X') " &
                    "INSERT INTO VENTASBALANZA (CODTICKET, LINEABALANZA, NUMTICKET, ESTADO) VALUES (90001, 90000, 'X', 1)")
        ' Both lines share ticket, date and hour, and are matched to products 901 and 902 through
        ' their CODIGOORIGINAL O901 and O902.
        Dim ticket = Tabla("ticket,Fecha,SucPertenece,vendedor,CodigoOriginal,Cantidad,Precio,Importe,Hora",
                           {"T900", "15/03/2024", "1", 1, "O901", 1.5D, 10000D, 15000D, "10:30"},
                           {"T900", "15/03/2024", "1", 1, "O902", 2D, 5000D, 10000D, "10:30"})
        Dim v As New Ventas

        ' Returns 1 for a stored ticket; the empty table below returns 0.
        Assert.Equal(1L, v.InsertarDeBalanza(ticket, 1, 1))
        Assert.Equal("T900", bd.Valor("SELECT NUMTICKET FROM VENTASBALCABEZERA WHERE CODTICKET = 90002"))
        ' Both lines are stored in state 0 with line codes above the existing 90000.
        Assert.Equal(2, Filas("VENTASBALANZA", "CODTICKET = 90002 AND ESTADO = 0 AND LINEABALANZA > 90000"))
        ' Lines are found by ticket text, date and hour.
        Dim lineas = v.DsRecorrerBalanza("T900", "15/03/2024", "10:30", 1, 1)
        Assert.Equal(2, lineas.Rows.Count)
        Assert.Equal(11000D, Convert.ToDecimal(lineas.Select("CODPRODUCTO = 901")(0)("PRECIOBRUTO")))
        Assert.Equal(0L, v.InsertarDeBalanza(Tabla("ticket,Fecha,SucPertenece"), 1, 1))

        Dim cod = Vender(v, 900, codticket:=90002)
        ' The sale keeps the ticket code it was given.
        Assert.Equal(90002D, N("SELECT CODTICKET FROM VENTAS WHERE CODVENTA = " & cod))
        ' Once a sale carries the ticket, its lines are no longer listed.
        Assert.Equal(0, v.DsRecorrerBalanza("T900", "15/03/2024", "10:30", 1, 1).Rows.Count)
    End Sub
#End Region

#Region "Stock and discount rules"
    <Fact>
    Public Sub ReglasDeStock_CantidadEnLineasControlYExistencia()
        ' Company 10: three branches belonging to 1002 and two families. Products 1001 (tracked,
        ' family 1002), 1002 (tracked, family 1001) and 1003 (untracked, family 1002). Stock 5.456
        ' exists only for 1001 at branch 1001.
        bd.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (1001, '1001', 'TIENDA', 1002, 10) " &
                    "INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (1002, '6', 'PROVEEDOR', 1002, 10) " &
                    "INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (1003, '11021', 'NORTE', 1002, 10) " &
                    "INSERT INTO FAMILIA VALUES (1001, '71', 10) INSERT INTO FAMILIA VALUES (1002, '10', 10) " &
                    "INSERT INTO PRODUCTOS (CODPRODUCTO, ACTUALIZARSTOCK, CODFAMILIA, CODEMPRESA) VALUES (1001, 1, 1002, 10) " &
                    "INSERT INTO PRODUCTOS (CODPRODUCTO, ACTUALIZARSTOCK, CODFAMILIA, CODEMPRESA) VALUES (1002, 1, 1001, 10) " &
                    "INSERT INTO PRODUCTOS (CODPRODUCTO, ACTUALIZARSTOCK, CODFAMILIA, CODEMPRESA) VALUES (1003, 0, 1002, 10) " &
                    "INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (1001, 1001, 5.456)")
        Dim v As New Ventas
        Dim lineas = Tabla("CodProducto,Cantidad", {5, 2D}, {6, 1D}, {5, 3D})
        ' With 0 and 0, the two rows of product 5 add up to 2 + 3 = 5.
        Assert.Equal(5, v.calcularCantLinea(lineas, 0, 0, 5))
        Assert.Equal(2, v.calcularCantLinea(lineas, 2, 3, 5))
        Assert.Equal(0, v.calcularCantLinea(lineas, 1, 0, 5))
        Dim kilos = Tabla("CodProducto,Cantidad", {1001, 2.4D}, {1001, 2.4D})
        ' 2,4 + 2,4 = 4.8 stays fractional.
        Assert.Equal(4.8D, v.calcularCantLinea(kilos, 0, 0, 1001))

        Assert.True(v.condicionControlStock(1001, 1001, 10, "VentasMinoristas"))
        ' 1002 differs from 1001 only in its family, and this alone turns the result False.
        Assert.False(v.condicionControlStock(1002, 1001, 10, "VentasMinoristas"))
        Assert.False(v.condicionControlStock(1003, 1001, 10, "VentasMinoristas"))
        Assert.True(v.condicionControlStock(1001, 1001, 10, "VentasMinoristasCaja"))
        ' Same product and form; only the branch changes, from 1001 to 1003.
        Assert.False(v.condicionControlStock(1001, 1003, 10, "VentasMinoristasCaja"))
        Assert.False(v.condicionControlStock(1001, 1001, 10, "Otra"))

        ' The results agree with comparing the sum of the two quantities to the stock. 1 + 1 = 2
        ' and 0.6 + 4.8 = 5.4 fit under 5.456, while 3 + 4 = 7 does not and returns -5.46.
        Assert.Equal(5.456D, v.verificarExistencia(1001, 1001, 1, 1, 0, 10, ""))
        Assert.Equal(-5.46D, v.verificarExistencia(1001, 1001, 3, 4, 0, 10, ""))
        Assert.Equal(5.456D, v.verificarExistencia(1001, 1001, 0.6D, v.calcularCantLinea(kilos, 0, 0, 1001), 0, 10, ""))
        ' With 1 as fifth argument, the same 3 + 4 returns the stock instead of a negative value.
        Assert.Equal(5.456D, v.verificarExistencia(1001, 1001, 3, 4, 1, 10, ""))
        ' An untracked product returns 0.
        Assert.Equal(0D, v.verificarExistencia(1003, 1001, 1, 0, 0, 10, ""))
    End Sub

    <Fact>
    Public Sub Sedeco_RedondeaElTotalA50EnLaUltimaLineaYLoRevierte()
        Dim v As New Ventas
        ' The results agree with taking the total down to a multiple of 50: 73 − 23 = 50, 37 − 37
        ' = 0, and 50 needs nothing.
        Assert.Equal(-23, v.CalcularDescuentoSedeco(73))
        Assert.Equal(-37, v.CalcularDescuentoSedeco(37))
        Assert.Equal(0, v.CalcularDescuentoSedeco(50))
        ' Agrees with 2 × 605 = 1210, whose included 10% tax is 1210 / 11 = 110.
        Assert.Equal(110D, v.calcularIVASedeco(10, 2, 605))

        Dim lineas = Tabla("precioventabruto,Cantidad,PorIva,porDesc,precioVentaNeto,Iva,SEDECO",
                           {"1000", "1", "10", "0", "1000", 0D, 0}, {"4000", "2", "10", "10", "3600", 0D, 0})
        ' A total ending in 73 puts −23 on the last line and returns 1.
        Assert.Equal(1, v.AgregarDescuentoSedeco(150073D, lineas, "", 1))
        Assert.Equal(-23, CInt(lineas.Rows(1)("SEDECO")))
        ' (4000 × 2 − 23) / 2 = 3988.5, taken from the gross price, so the 10% line discount no
        ' longer applies.
        Assert.Equal(3988.5D, lineas.Rows(1)("precioVentaNeto"))
        ' 3988.5 × 2 = 7977, and its included tax at 10% is 7977 / 11. Rounding to 10 places is
        ' needed because the quotient does not end.
        Assert.Equal(Math.Round(7977D / 11D, 10), Math.Round(CDec(lineas.Rows(1)("Iva")), 10))
        ' A total already on a multiple of 50 gets nothing and returns 0.
        Assert.Equal(0, v.AgregarDescuentoSedeco(150050D, lineas, "", 1))

        Assert.Equal(1, v.revertirDescuentoSedeco(1, 0, lineas, "", 1))
        Assert.Equal(0, CInt(lineas.Rows(1)("SEDECO")))
        ' The net goes back to 4000 less 10%, and the tax to 7200 / 11.
        Assert.Equal(3600D, lineas.Rows(1)("precioVentaNeto"))
        Assert.Equal(Math.Round(7200D / 11D, 10), Math.Round(CDec(lineas.Rows(1)("Iva")), 10))
    End Sub

    <Fact>
    Public Sub EsMolinos_SegunElRucDeLaEmpresa1()
        Dim v As New Ventas
        Assert.False(v.EsMolinos())
        ' The result depends only on the RUC of company 1; the constructor's RUC gives False.
        bd.Ejecutar("UPDATE EMPRESA SET RUCCONTRIBUYENTE = '80005366-4' WHERE CODEMPRESA = 1")
        Try
            Assert.True(v.EsMolinos())
        Finally
            ' Restored in Finally because every test in the collection shares company 1.
            bd.Ejecutar("UPDATE EMPRESA SET RUCCONTRIBUYENTE = '80012345-6' WHERE CODEMPRESA = 1")
        End Try
    End Sub
#End Region

#Region "Electronic document helpers"
    Private Shared Function Firmado(cdc As String) As String
        ' Base64 of a minimal signed document whose DE element carries the CDC in its Id, the
        ' shape ExtraerCDC reads.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes("<rDE xmlns=""http://ekuatia.set.gov.py/sifen/xsd""><dVerFor>150</dVerFor><DE Id=""" & cdc & """><dDVId>1</dDVId></DE></rDE>"))
    End Function

    <Fact>
    Public Sub DocumentoElectronico_TablaXmlCdcYRegenerar()
        Datos(1100)
        Dim v As New Ventas
        Dim cod = Vender(v, 1100)
        ' 44 characters: 43 ones followed by 7.
        Dim cdc = New String("1"c, 43) & "7"
        Assert.Equal("VENTAS", v.tablamov(2))
        Assert.Equal("CODVENTA", v.campoCodmov(2))
        ' Spelled as tablamov returns it.
        Assert.Equal("TRANFERENCIA", v.tablamov(1))

        Assert.StartsWith("<rDE", v.TraerXMLmovimiento(2, cod))
        ' A sale code with no row returns "0" instead of XML.
        Assert.Equal("0", v.TraerXMLmovimiento(2, cod + 999999))
        ' The Id comes back wrapped in single quotes.
        Assert.Equal("'" & cdc & "'", v.ExtraerCDC(Firmado(cdc)))

        bd.Ejecutar("UPDATE VENTAS SET XML_FIRMADO = '" & Firmado(cdc) & "' WHERE CODVENTA = " & cod)
        ' guardarCDC reads XML_FIRMADO of the sale, stores the CDC without quotes and opens no
        ' box.
        Assert.Empty(Avisos(Sub() v.guardarCDC(cod, 1, "", 2)))
        Assert.Equal(cdc, bd.Valor("SELECT CDC FROM VENTAS WHERE CODVENTA = " & cod))

        Dim otro = New String("2"c, 44)
        ' guardarCDCInsitu takes the quoted CDC directly instead of reading the signed XML.
        Assert.Empty(Avisos(Sub() v.guardarCDCInsitu(cod, 1, "", 2, "'" & otro & "'")))
        Assert.Equal(otro, bd.Valor("SELECT CDC FROM VENTAS WHERE CODVENTA = " & cod))

        bd.Ejecutar("UPDATE VENTAS SET XML_DATA = NULL WHERE CODVENTA = " & cod)
        ' With XML_DATA cleared, RegenerarXML builds and stores it again. The same call with 2 as
        ' third argument returns False.
        Assert.True(v.RegenerarXML(cod, 1, 1))
        Assert.Contains(cdc.Substring(0, 2), CStr(bd.Valor("SELECT XML_DATA FROM VENTAS WHERE CODVENTA = " & cod)))
        Assert.False(v.RegenerarXML(cod, 1, 2))
    End Sub

    <Fact>
    Public Sub DocumentoElectronico_SinCdcValidoMuestraElErrorDelLog()
        Datos(1200)
        Dim v As New Ventas
        Dim cod = Vender(v, 1200)
        bd.Ejecutar("UPDATE VENTAS SET XML_FIRMADO = 'no es base64' WHERE CODVENTA = " & cod &
                    " INSERT INTO LOG_FAC_ELECTRONICA VALUES ('Rechazado', 2, " & cod & ", GETDATE())")
        Dim resultado As String = Nothing
        Dim titulos = Avisos(Sub() resultado = v.ExtraerCDC("no es base64"))
        ' Base64 that cannot be decoded gives the text "NULL" and one box.
        Assert.Equal("NULL", resultado)
        Assert.Single(titulos)

        titulos = Avisos(Sub() v.guardarCDC(cod, 1, "", 2))
        Assert.True(IsDBNull(bd.Valor("SELECT CDC FROM VENTAS WHERE CODVENTA = " & cod)))
        ' guardarCDC leaves CDC null and opens two boxes, the second carrying the error title.
        Assert.Equal(2, titulos.Count)
        Assert.Equal("Ha ocurrido un error al enviar la factura electrónica", titulos(1))
    End Sub

    <Fact>
    Public Sub ImprimirKude_EscribeElPdfYSinImpresoraMuestraElError()
        Datos(1300)
        Dim v As New Ventas
        Dim cod = Vender(v, 1300)
        ' A fresh temp folder per run, so the single-file check below cannot see files from
        ' another run.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "kude" & Guid.NewGuid().ToString("N"))
        ' With no KUDE stored on the sale, this message is returned.
        Assert.Equal("Incoveniente con el Comprobante. Comuniquese con el Adminsitrador", v.Imprimir_kuDE(cod, 1, carpeta, "PDF", 2, 1))

        Dim pdf = Encoding.ASCII.GetBytes("%PDF-1.4 prueba")
        bd.Ejecutar("UPDATE VENTAS SET KUDE = '" & Convert.ToBase64String(pdf) & "' WHERE CODVENTA = " & cod)
        Dim resultado As String = Nothing
        Dim titulos = Avisos(Sub() resultado = v.Imprimir_kuDE(cod, 1, carpeta, "PDF", 2, 1))
        Assert.Equal("", resultado)
        Assert.Equal({"Facturacion Electronica"}, titulos)
        ' The stored base64 is decoded and written unchanged as the only file in CarpetaPDF.
        Assert.Equal(pdf, File.ReadAllBytes(Assert.Single(Directory.GetFiles(Path.Combine(carpeta, "CarpetaPDF")))))
        Directory.Delete(carpeta, True)
    End Sub
#End Region
End Class
