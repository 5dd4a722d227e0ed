Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net.NetworkInformation

' Trabajos de SentConfiguracion contra el sustituto de SQL Server (empresas 91-99 propias de estas pruebas)
<Collection("BD")>
Public Class ConfiguracionTests
    Private ReadOnly bd As BaseDeDatos

    Public Sub New(bd As BaseDeDatos)
        Me.bd = bd
    End Sub

    ' Los 47 valores de texto de Insertar/Modificar: numéricos "0" (NULL), textos "" (NULL).
    ' 0-1 decimales, 2-3 monedas, 4-8 productos, 9-13 cálculos, 14-23 colores, 24-29 tamaños,
    ' 30 formato de fecha, 31-44 conceptos, 45-46 cuentas de diferencia de cambio
    Private Shared Function Valores() As String()
        ' Every slot starts as "0", which the code under test stores as NULL for numeric columns.
        Dim v = Enumerable.Repeat("0", 47).ToArray()
        ' Range(4, 5) yields 4..8 and Range(14, 10) yields 14..23; together with 30 these are the
        ' text slots, and they start as "".
        For Each i In Enumerable.Range(4, 5).Concat(Enumerable.Range(14, 10)).Concat({30})
            v(i) = ""
        Next
        Return v
    End Function

    Private Shared Function Insertar(empresa As Long, v As String()) As Long
        ' The second argument, 7, ends up in CODUSUARIO; the third is the company. The return
        ' value is the new CODCONFIGURACION.
        Return New SentConfiguracion.Configuracion().Insertar(0, 7, empresa, v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22), v(23), v(24), v(25), v(26), v(27), v(28), v(29), v(30), v(31), v(32), v(33), v(34), v(35), v(36), v(37), v(38), v(39), v(40), v(41), v(42), v(43), v(44), v(45), v(46))
    End Function

    Private Shared Function Modificar(cod As Long, v As String()) As Boolean
        ' The user passed here is 8 and the company is 0, yet the Modificar test expects
        ' CODEMPRESA to keep its inserted value. The update therefore leaves the company column
        ' alone.
        Return New SentConfiguracion.Configuracion().Modificar(cod, 8, 0, v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22), v(23), v(24), v(25), v(26), v(27), v(28), v(29), v(30), v(31), v(32), v(33), v(34), v(35), v(36), v(37), v(38), v(39), v(40), v(41), v(42), v(43), v(44), v(45), v(46))
    End Function

    Private Function Columna(cod As Long, expresion As String) As Object
        ' The SQL is built by concatenation so that expresion can be any SQL expression, for
        ' example CONVERT(...), and not only a column name.
        Return bd.Valor("SELECT " & expresion & " FROM CONFIGURACION WHERE CODCONFIGURACION = " & cod)
    End Function

    <Fact>
    Public Sub Insertar_ClaveSiguienteTextoEntreComillasCerosNulosYFechaDelDia()
        ' The new key is expected to be the previous maximum plus one. For example, with a maximum
        ' of 41 the insert must return 42, and with an empty table (ISNULL gives 0) it must return
        ' 1.
        Dim anterior = CLng(bd.Valor("SELECT ISNULL(MAX(CODCONFIGURACION), 0) FROM CONFIGURACION"))
        Dim v = Valores()
        ' The apostrophe checks that text is quoted correctly. "12.5abc" in slot 11 must be stored
        ' as 12.5 in PORCENDESC, so the trailing letters are dropped. Slot 0 feeds
        ' CANDECIMALESIMPORTE.
        v(0) = "2" : v(4) = "Pollo O'Brien" : v(11) = "12.5abc" : v(14) = "Rojo" : v(30) = "dd/MM/yyyy"

        Dim cod = Insertar(91, v)

        Assert.Equal(anterior + 1, cod)
        Assert.Equal("Pollo O'Brien", Columna(cod, "PRODUCTO1"))
        Assert.Equal(12.5D, CDec(Columna(cod, "PORCENDESC")))
        Assert.Equal(2, CInt(Columna(cod, "CANDECIMALESIMPORTE")))
        ' PRODUCTO2 (slot 5, "") and MONEDA1 (slot 2, "0") both come back NULL.
        Assert.Equal(DBNull.Value, Columna(cod, "PRODUCTO2"))
        Assert.Equal(DBNull.Value, Columna(cod, "MONEDA1"))
        Assert.Equal(7, CInt(Columna(cod, "CODUSUARIO")))
        ' FECGRA: el día y la hora de ahora
        Assert.Equal(Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture), Columna(cod, "CONVERT(VARCHAR(10), FECGRA, 103)"))
        Assert.InRange(CDate(Columna(cod, "FECGRA")), Now.AddMinutes(-2), Now)
    End Sub

    <Fact>
    Public Sub Modificar_ReescribeLaFilaYGuardaNuloConUnNumeroVacio()
        Dim v = Valores()
        v(2) = "5" : v(4) = "Viejo"
        Dim cod = Insertar(92, v)
        ' Setting slot 2 back to "0" must turn MONEDA1 into NULL, and "10" in slot 24 must land in
        ' TAMANO1.
        v(2) = "0" : v(4) = "Nuevo" : v(9) = "1" : v(24) = "10"

        Assert.True(Modificar(cod, v))
        Assert.Equal("Nuevo", Columna(cod, "PRODUCTO1"))
        Assert.Equal(DBNull.Value, Columna(cod, "MONEDA1"))
        Assert.Equal(10, CInt(Columna(cod, "TAMANO1")))
        Assert.Equal(8, CInt(Columna(cod, "CODUSUARIO")))
        Assert.Equal(92, CInt(Columna(cod, "CODEMPRESA")))

        ' Un número vacío se guarda como NULL
        v(4) = "Otro" : v(9) = ""
        Assert.True(Modificar(cod, v))
        Assert.Equal("Otro", Columna(cod, "PRODUCTO1"))
        ' Slot 9 maps to CALCIVA. An empty string there is written as NULL, the same as "0".
        Assert.Equal(DBNull.Value, Columna(cod, "CALCIVA"))
    End Sub

    <Fact>
    Public Sub InsertarYModificar_GuardanLaFechaDeHoyConCulturaMesDia()
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-US the day and month swap places in short dates, so the write must not depend
        ' on the thread culture. The original culture is restored in Finally so that later tests
        ' on this thread are not affected.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Dim cod = Insertar(91, Valores())
            Assert.InRange(CDate(Columna(cod, "FECGRA")), Now.AddMinutes(-2), Now)
            ' FECGRA is cleared first so the following assertion can only pass if Modificar wrote
            ' the date itself.
            bd.Ejecutar("UPDATE CONFIGURACION SET FECGRA = NULL WHERE CODCONFIGURACION = " & cod)
            Assert.True(Modificar(cod, Valores()))
            Assert.InRange(CDate(Columna(cod, "FECGRA")), Now.AddMinutes(-2), Now)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Fact>
    Public Sub InsertarYModificar_LeenElDescuentoConComaDecimal()
        Dim v = Valores()
        ' A comma as the decimal separator must also be read as a decimal point: "2,5" → 2.5 and
        ' "0,75" → 0.75.
        v(11) = "2,5"
        Dim cod = Insertar(91, v)
        Assert.Equal(2.5D, CDec(Columna(cod, "PORCENDESC")))
        v(11) = "0,75"
        Assert.True(Modificar(cod, v))
        Assert.Equal(0.75D, CDec(Columna(cod, "PORCENDESC")))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraPorClaveYFallaSinClave()
        Dim cod = Insertar(93, Valores())
        Dim cfg As New SentConfiguracion.Configuracion
        ' The key is passed with spaces around it; the delete must still hit the row.
        Assert.True(cfg.Eliminar(" " & cod & " "))
        Assert.Equal(0, CInt(bd.Valor("SELECT COUNT(*) FROM CONFIGURACION WHERE CODCONFIGURACION = " & cod)))
        ' Deleting a key that no longer exists still returns True. Only a missing key (Nothing)
        ' returns False.
        Assert.True(cfg.Eliminar(cod.ToString()))
        Assert.False(cfg.Eliminar(Nothing))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_DevuelveLasClavesDeLaEmpresa()
        Dim uno = Insertar(94, Valores())
        Dim dos = Insertar(94, Valores())
        Dim filas = New SentConfiguracion.Configuracion().DsRecorrerCodigo(94).Tables(0).Rows
        ' The keys are sorted before comparing because the query's row order is not asserted.
        ' Company 990 has no rows but still yields a table.
        Assert.Equal({uno, dos}, filas.Cast(Of DataRow).Select(Function(f) CLng(f("CODCONFIGURACION"))).OrderBy(Function(c) c).ToArray())
        Assert.Empty(New SentConfiguracion.Configuracion().DsRecorrerCodigo(990).Tables(0).Rows)
    End Sub

    Private Function InsertarConMonedaYCuenta(empresa As Long) As Long
        ' Codes are formed by concatenation. For company 95, MONEDA gets 9501 and PLANCUENTAS gets
        ' 9502, so each company's rows stay apart.
        bd.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA) VALUES (" & empresa & "01, 'USD', 'Dolar')")
        bd.Ejecutar("INSERT INTO PLANCUENTAS (CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA) VALUES (" & empresa & "02, '4.1.01', 'Diferencia de cambio')")
        Dim v = Valores()
        ' Slot 45 points at the new account. Slot 46 holds 999999, which has no PLANCUENTAS row,
        ' so the lookup for that account finds nothing.
        v(2) = empresa & "01" : v(4) = "Leche" : v(45) = empresa & "02" : v(46) = "999999"
        Return Insertar(empresa, v)
    End Function

    <Fact>
    Public Sub DsRecorrerDescripcion_DevuelveDescripcionesYValoresPorDefecto()
        Dim cod = InsertarConMonedaYCuenta(95)
        ' The read joins descriptions and fills defaults. A NULL currency or product comes back as
        ' "", TAMANO1 stored as NULL comes back as "8", and FORMATOFECHA stays DBNull.
        Dim fila = New SentConfiguracion.Configuracion().DsRecorrerDescripcion(cod, 95).Tables(0).Rows(0)
        Assert.Equal(cod, CLng(fila("CODCONFIGURACION")))
        Assert.Equal("USD", fila("MONEDA1"))
        Assert.Equal("", fila("MONEDA2"))
        Assert.Equal("Leche", fila("PRODUCTO1"))
        Assert.Equal("", fila("PRODUCTO2"))
        Assert.Equal("8", fila("TAMANO1"))
        Assert.Equal(DBNull.Value, fila("FORMATOFECHA"))
        Assert.Equal("4.1.01", fila("NUMDIFCAMPAGO"))
        Assert.Equal("Diferencia de cambio", fila("DesDIFCAMPAGO"))
        ' Cuenta que no está en PLANCUENTAS
        Assert.Equal("0", fila("CUEDIFCAMCOBRO"))
    End Sub

    <Fact>
    Public Sub BuscarConfiguracion_AgregaElFormatoDeCuentaDeLaEmpresa()
        Dim cod = InsertarConMonedaYCuenta(96)
        ' FORMATOCUENTA comes from CONPARAMETRO for the same company. Exactly one row is expected
        ' for company 96.
        bd.Ejecutar("INSERT INTO CONPARAMETRO (CODEMPRESA, FORMATOCUENTA) VALUES (96, '9.9.99')")
        Using dr As SqlDataReader = New SentConfiguracion.Configuracion().BuscarConfiguracion(96)
            Assert.True(dr.Read())
            Assert.Equal(cod, CLng(dr("CODCONFIGURACION")))
            Assert.Equal("USD", dr("MONEDA1"))
            Assert.Equal("9.9.99", dr("FORMATOCUENTA"))
            Assert.False(dr.Read())
        End Using
        ' Sin fila en CONPARAMETRO el formato es ''
        Insertar(97, Valores())
        Using dr As SqlDataReader = New SentConfiguracion.Configuracion().BuscarConfiguracion(97)
            Assert.True(dr.Read())
            Assert.Equal("", dr("FORMATOCUENTA"))
        End Using
    End Sub

    <Fact>
    Public Sub BuscarConfiguracionStock_LeeNulosComoCeroYClienteComoClientes()
        ' Only these columns are inserted. The reader must expose CLIENTE as CLIENTES, turn the
        ' NULL STOCKNEGATIVO into 0, and return 0 for PORCIENTODESCUENTO, which is never set.
        bd.Ejecutar("INSERT INTO VENTASCONFIG (CODCONFIG, CODEMPRESA, VENCIMIENTOFACTURA, CLIENTE, STOCKNEGATIVO) VALUES (9801, 98, 30, 4455, NULL)")
        Using dr As SqlDataReader = New SentConfiguracion.Configuracion().BuscarConfiguracionStock(98)
            Assert.True(dr.Read())
            Assert.Equal(30, CInt(dr("VENCIMIENTOFACTURA")))
            Assert.Equal(4455, CLng(dr("CLIENTES")))
            Assert.Equal(0, CInt(dr("STOCKNEGATIVO")))
            Assert.Equal(0D, CDec(dr("PORCIENTODESCUENTO")))
        End Using
    End Sub

    <Fact>
    Public Sub BuscarConfiguracionProduccion_DevuelveLosProductosDeLaEmpresa()
        bd.Ejecutar("INSERT INTO PRODUCCIONCONFIG (CODEMPRESA, CODPOLLITO, CODPOLLO) VALUES (99, 501, NULL)")
        Using dr As SqlDataReader = New SentConfiguracion.Configuracion().BuscarConfiguracionProduccion(99)
            Assert.True(dr.Read())
            Assert.Equal(501, CLng(dr("CODPOLLITO")))
            ' Unlike the stock read, this read does not replace NULL: CODPOLLO comes back as
            ' DBNull.
            Assert.Equal(DBNull.Value, dr("CODPOLLO"))
        End Using
        Using dr As SqlDataReader = New SentConfiguracion.Configuracion().BuscarConfiguracionProduccion(990)
            Assert.False(dr.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ObtenerCorreo_LeeElCorreoDeLaConfiguracionYEmpresa()
        ' Company 90 is used here even though the suite's companies are 91-99. SSL and CC are left
        ' unset so that their defaults, 0 and "", can be checked.
        bd.Ejecutar("INSERT INTO CONFIGURACION (CODCONFIGURACION, CODEMPRESA, USUARIOEMAIL, PASSEMAIL, PUERTO, HOST, CORREO, NOMBRECORREO) " &
                    "VALUES (90001, 90, 'facturas', 'clave', 587, 'smtp.empresa.com.py', 'facturas@empresa.com.py', 'Facturación')")
        Using dr As SqlDataReader = New SentConfiguracion.Configuracion().ObtenerCorreo("90001", "90")
            Assert.True(dr.Read())
            Assert.Equal("smtp.empresa.com.py", dr("HOST"))
            Assert.Equal(587, CInt(dr("PUERTO")))
            Assert.Equal("Facturación", dr("NOMBRECORREO"))
            Assert.Equal(0, CInt(dr("SSL")))
            Assert.Equal("", dr("CC"))
        End Using
        ' The lookup filters on both configuration and company, so the right key with company 91
        ' returns no row.
        Using dr As SqlDataReader = New SentConfiguracion.Configuracion().ObtenerCorreo("90001", "91")
            Assert.False(dr.Read())
        End Using
    End Sub

    ' Conexiones abiertas con el sustituto (sin pool, cada conexión cerrada suelta su socket)
    Private Function Abiertas() As Integer
        Dim puerto = CInt(New SqlConnectionStringBuilder(bd.Conexion).DataSource.Split(","c)(1))
        ' Only connections in the Established state whose remote end is that port are counted.
        ' Without pooling, this equals the number of SqlConnections currently open against the
        ' stub.
        Return IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = puerto AndAlso c.State = TcpState.Established)
    End Function

    <Fact>
    Public Sub Lecturas_NoDejanConexionesAbiertas()
        ' Que ninguna conexión perdida por pruebas anteriores se cierre entre las dos cuentas
        GC.Collect() : GC.WaitForPendingFinalizers()
        ' Each reader is closed by the test. If closing it did not also close its connection, the
        ' count after the reads would be higher than this one.
        Dim antes = Abiertas()
        Dim cfg As New SentConfiguracion.Configuracion
        cfg.BuscarConfiguracion(96).Close()
        cfg.BuscarConfiguracionStock(98).Close()
        cfg.BuscarConfiguracionProduccion(99).Close()
        cfg.ObtenerCorreo("90001", "90").Close()
        Call New SentConfiguracion.Configuracion().DsRecuperarConfiguracionMail()
        Call New SentConfiguracion.Configuracion().DsRecuperarConfiguracionMail(1)
        Assert.Equal(antes, Abiertas())
    End Sub

    ' CONFIGURACION_EMAIL guarda una sola configuración de correo: cada prueba la vacía primero
    <Fact>
    Public Sub InsertarConfiguracionMail_GuardaRecortadoYAmbasLecturasLoDevuelven()
        bd.Ejecutar("DELETE FROM CONFIGURACION_EMAIL")
        Dim cfg As New SentConfiguracion.Configuracion
        ' With the table empty, the read still returns one row, with PUERTO defaulting to "0".
        Assert.Equal("0", cfg.DsRecuperarConfiguracionMail().Rows(0)("PUERTO"))

        ' The port and CC are padded with spaces and BCC is Nothing. The stored values are
        ' expected to be trimmed, with Nothing stored as "".
        Assert.True(cfg.InsertarConfiguracionMail(" 587 ", "smtp.empresa.com.py", "facturas", "clave", "facturas@empresa.com.py", " jefe@empresa.com.py ", Nothing, "acuse@empresa.com.py"))

        Dim fila = cfg.DsRecuperarConfiguracionMail().Rows(0)
        Assert.Equal("587", fila("PUERTO"))
        Assert.Equal("jefe@empresa.com.py", fila("CC"))
        Assert.Equal("", fila("BCC"))
        Assert.Equal("acuse@empresa.com.py", fila("CORREO_DE_ACUSE"))
        ' The overload taking 1 returns the same data without the CORREO_DE_ACUSE column.
        Dim sinAcuse = cfg.DsRecuperarConfiguracionMail(1)
        Assert.Equal("smtp.empresa.com.py", sinAcuse.Rows(0)("HOST"))
        Assert.False(sinAcuse.Columns.Contains("CORREO_DE_ACUSE"))
        ' Sin puerto Trim falla dentro del Try
        Assert.False(cfg.InsertarConfiguracionMail(Nothing, "h", "c", "p", "e", "", "", ""))
    End Sub

    <Fact>
    Public Sub ModificarConfiguracionMail_ReescribeLaFilaExistente()
        bd.Ejecutar("DELETE FROM CONFIGURACION_EMAIL")
        Dim cfg As New SentConfiguracion.Configuracion
        ' Sin fila no hay nada que modificar, pero devuelve True
        Assert.True(cfg.ModificarConfiguracionMail("25", "h", "c", "p", "e", "", "", ""))
        ' Modificar only updates an existing row; it never inserts one.
        Assert.Equal(0, CInt(bd.Valor("SELECT COUNT(*) FROM CONFIGURACION_EMAIL")))

        cfg.InsertarConfiguracionMail("25", "viejo.host", "c", "p", "e@x.py", "cc@x.py", "", "")
        Assert.True(cfg.ModificarConfiguracionMail(" 465 ", " smtp.nuevo.com.py ", "facturas", "clave2", "envio@x.py", Nothing, "oculto@x.py", Nothing))

        Dim fila = cfg.DsRecuperarConfiguracionMail().Rows(0)
        Assert.Equal("465", fila("PUERTO"))
        Assert.Equal("smtp.nuevo.com.py", fila("HOST"))
        Assert.Equal("clave2", fila("CREDENCIALPASSW"))
        Assert.Equal("", fila("CC"))
        Assert.Equal("oculto@x.py", fila("BCC"))
        ' A Nothing port makes Modificar return False, just as it does for Insertar.
        Assert.False(cfg.ModificarConfiguracionMail(Nothing, "h", "c", "p", "e", "", "", ""))
    End Sub
End Class
