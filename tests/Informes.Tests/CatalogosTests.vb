''' <summary>Catalogue listings: one Detalle row per code of company 10, the company name in the header.</summary>
<Collection("BD")>
Public Class CatalogosTests
    Inherits PruebaInforme

    ''' <summary>
    ''' Passes the shared database fixture to the base, whose constructor seeds the sample rows only
    ''' for the first test class built, so every test here reads the same company 10 data.
    ''' </summary>
    Public Sub New(bd As BaseDeDatos)
        MyBase.New(bd)
    End Sub

    <Fact>
    Public Sub CajasConceptosMonedasYCobradores()
        ' Reports without parameters go through AddressOf, those with arguments through a lambda;
        ' either way Correr fails the test if the report shows a message box.
        Dim ds = Correr(AddressOf inf.InfCaja)
        Assert.Equal("EMPRESA PRUEBA", Cab(ds)("Campo1"))
        Fila(Det(ds)(0), "Campo1", "CAJA01", "Campo3", "CASA MATRIZ", "Campo4", "CC1 - ADMINISTRACION", "Campo5", "CAJA GENERAL", "Campo7", "JUAN PEREZ", "Campo8", "CAJERO1", "Campo9", "01/05/2026")
        ' CAJA02 is seeded with two NULL columns and still gets a row; Fila's string comparison
        ' shows the gaps come back as the text " - " and an empty string, not as DBNull.
        Fila(Det(ds)(1), "Campo1", "CAJA02", "Campo4", " - ", "Campo5", "", "Campo7", "MARIA LOPEZ")
        ds = Correr(AddressOf inf.InfTipoEgreso)
        Fila(Det(ds)(0), "Campo1", "E01", "Campo2", "GASTOS VARIOS", "Campo3", "1.1.1", "Campo5", "CAJERO1", "Campo7", "SI")
        ds = Correr(Function() inf.infMoneda(1))
        ' The seeded flag pairs, 0,1 for GS and 1,0 for USD, print as NO/SI and SI/NO.
        Fila(Det(ds)(0), "Campo1", "GS", "Campo3", "Gs.", "Campo4", "NO", "Campo5", "SI")
        Fila(Det(ds)(1), "Campo1", "USD", "Campo2", "DOLARES", "Campo4", "SI", "Campo5", "NO")
        ds = Correr(Function() inf.infCobrador(1))
        Fila(Det(ds)(0), "Campo1", "C01", "Campo2", "JUAN PEREZ", "Campo3", "CAJERO1")
        ' C02 has a NULL user in the seed, so its Campo3 must be an empty string.
        Fila(Det(ds)(1), "Campo1", "C02", "Campo3", "")
        Assert.Equal("EMPRESA PRUEBA", Cab(ds)("Campo1"))
    End Sub

    <Fact>
    Public Sub SucursalesYGeografia()
        Dim ds = Correr(Function() inf.infSucursal(1))
        Fila(Det(ds)(0), "Campo1", "001", "Campo2", "CASA MATRIZ", "Campo3", "AV. ESPANA 100", "Campo4", "021-555", "Campo5", "ZONA NORTE / PARAGUAY / CENTRAL / LUQUE")
        ' There are two rows because branch 2316 also belongs to company 10.
        Assert.Equal(2, Det(ds).Count)
        Fila(Det(Correr(Function() inf.infCiudad(1)))(0), "Campo1", "01", "Campo2", "LUQUE", "Campo3", "CENTRAL")
        Fila(Det(Correr(Function() inf.infPais(1)))(0), "Campo1", "PY", "Campo2", "PARAGUAY")
        Fila(Det(Correr(Function() inf.infDepartamento(1)))(0), "Campo1", "11", "Campo2", "CENTRAL", "Campo3", "PARAGUAY")
        ds = Correr(Function() inf.infZona(2))
        Fila(Det(ds)(0), "Campo1", "Z1", "Campo2", "ZONA NORTE", "Campo3", "LUQUE")
        Assert.Equal("EMPRESA PRUEBA", Cab(ds)("Campo1"))
    End Sub

    <Fact>
    Public Sub ComprobantesFormasDeCobroCotizacionesYTipos()
        Dim ds = Correr(Function() inf.infTipoComprobante(1))
        ' Comprobante flags print as "X" or a single space; REC has a NULL account, so its account
        ' code is a space as well.
        Fila(Det(ds)(0), "Campo1", "FAC", "Campo3", " ", "Campo6", "X", "Campo7", " ", "Campo13", "1.1.1", "Campo14", "CAJA GENERAL")
        Fila(Det(ds)(1), "Campo1", "REC", "Campo6", " ", "Campo7", "X", "Campo13", " ")
        ds = Correr(AddressOf inf.InfTipoFormaCobro)
        Assert.Equal(5, Det(ds).Count)
        Fila(Det(ds)(0), "Campo1", "EFE", "Campo2", "EFECTIVO")
        ' The range goes in twice: as dd/MM/yyyy texts, which the header echoes, and as a yyyymmdd
        ' SQL fragment that does the filtering; 7300 and 7350 are the two rates seeded for 01/05.
        ds = Correr(Function() inf.InfRangoMonedaCotizacion("USD", "USD", "01/05/2026", "31/05/2026", " AND C.FECHAMOVIMIENTO BETWEEN '20260501' AND '20260531' "))
        Fila(Det(ds)(0), "Campo1", "USD", "Campo2", "DOLARES", "Campo3", "01/05/2026", "Numero1", 7300, "Numero2", 7350)
        Fila(Cab(ds), "Campo2", "USD", "Campo4", "01/05/2026", "Campo5", "31/05/2026")
        ' These two reports take the schema path and the company data as arguments instead of
        ' reading them from inf's properties.
        ds = Correr(Function() inf.InfTipoPago(Carpeta & "DsInforme.xsd", EMP, "EMPRESA PRUEBA", 1, "CASA MATRIZ"))
        Fila(Det(ds)(0), "Campo1", "P01", "Campo2", "CONTADO", "Campo3", "1.1.1", "Campo4", "CAJA GENERAL", "Campo5", "SI")
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Numero1", 1)
        ds = Correr(Function() inf.InfTipoCaja(Carpeta & "DsInforme.xsd", EMP, "EMPRESA PRUEBA", 1, "CASA MATRIZ"))
        Fila(Det(ds)(0), "Campo1", "TC1", "Campo2", "CAJA CHICA", "Campo5", "SI")
        Fila(Cab(ds), "Campo1", "EMPRESA PRUEBA", "Numero1", 1)
    End Sub
End Class
