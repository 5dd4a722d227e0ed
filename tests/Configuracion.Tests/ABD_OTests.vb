Imports System.Data.SqlClient
Imports BD
Imports Oracle.ManagedDataAccess.Client

' BD ABD_O: la conexión "Oracle" del sustituto pasa al SQL Server que nombran los ajustes
<Collection("BD")>
Public Class ABD_OTests
    Private ReadOnly bd As BaseDeDatos

    ''' <summary>
    ''' xUnit injects the shared collection fixture, so this class sees the same database and the
    ''' same rewritten appsettings.json as the other "BD" test classes.
    ''' </summary>
    Public Sub New(bd As BaseDeDatos)
        Me.bd = bd
    End Sub

    <Fact>
    Public Sub New_LeeLosAjustesYGanaLaCadenaDelJson()
        ' Total.xml apunta al puerto 14330; appsettings.json, al sustituto de esta prueba
        Dim esperada As New SqlConnectionStringBuilder(bd.Conexion)
        ' Both strings go through SqlConnectionStringBuilder, so key order, spacing and casing
        ' differences do not fail the comparison; only the values must match.
        Assert.Equal(esperada.ConnectionString, New SqlConnectionStringBuilder(New ABD_O().Conect).ConnectionString)
    End Sub

    <Fact>
    Public Sub Abrir_DevuelveLaConexionAbiertaYNoLaReabre()
        Dim ser As New ABD_O
        Dim cn = ser.Abrir()
        Assert.Equal(ConnectionState.Open, cn.State)
        ' A second Abrir while the connection is open must return the very same object. After
        ' Cerrar, Abrir must build a new one.
        Assert.Same(cn, ser.Abrir())
        ser.Cerrar(cn)
        Assert.Equal(ConnectionState.Closed, cn.State)
        Assert.NotSame(cn, ser.Abrir())
    End Sub

    <Fact>
    Public Sub AbrirPorReferencia_AbreLaCerradaYDejaLaAbierta()
        Dim ser As New ABD_O
        Dim cn As New OracleConnection
        ' This overload works on the caller's connection: it opens a closed one, and calling it
        ' again on an open one leaves it open rather than failing.
        ser.Abrir(cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        ser.Abrir(cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        ser.Cerrar(cn)
        Assert.Equal(ConnectionState.Closed, cn.State)
        ' Cerrar una conexión nunca abierta no falla
        ser.Cerrar(New OracleConnection)
    End Sub

    <Fact>
    Public Sub ProbarConexion_DevuelveLasFilasDeArticulo()
        ' Keys 8801 and 8802 plus the filter CODARTICULO >= 8801 keep rows inserted by other tests
        ' in the shared database out of the comparison. Sorting by key fixes the expected order.
        bd.Ejecutar("INSERT INTO ARTICULO (CODARTICULO, DESARTICULO) VALUES (8801, 'Pollo entero')")
        bd.Ejecutar("INSERT INTO ARTICULO (CODARTICULO, DESARTICULO) VALUES (8802, 'Huevos x 30')")
        Dim tabla = New ABD_O().probarConexion()
        Assert.Equal("dtResultado", tabla.TableName)
        Assert.Equal({"Pollo entero", "Huevos x 30"}, tabla.Select("CODARTICULO >= 8801", "CODARTICULO").Select(Function(f) CStr(f("DESARTICULO"))).ToArray())
    End Sub
End Class
