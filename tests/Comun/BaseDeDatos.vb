Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free port with a fresh file and db/schema.sql,
''' and points appsettings.json beside the test assemblies at it. Shared by the tests of the "BD" collection.
''' </summary>
Public Class BaseDeDatos
    Implements IDisposable

    ''' <summary>
    ''' Resolved once per test process by walking up from the test binaries; shared so that
    ''' ServicioMiFactura can find its stub's binaries under the same root.
    ''' </summary>
    Public Shared ReadOnly Raiz As String = BuscarRaiz()
    Public ReadOnly Conexion As String
    Private ReadOnly proceso As Process

    Public Sub New()
        ' Startup order matters: pick a port, start the stub, wait until it accepts a connection,
        ' and only then rewrite appsettings.json, so that code under test never reads a connection
        ' string whose server is not yet listening.
        Dim puerto As Integer = PuertoLibre()
        ' A new GUID-named file per fixture means each test run starts from an empty database
        ' built by schema.sql, with no rows left over from earlier runs.
        Dim archivo As String = Path.Combine(Path.GetTempPath(), "integrador-" & Guid.NewGuid().ToString("N") & ".db")
        Dim dll As String = Path.Combine(Raiz, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll")
        proceso = Process.Start(New ProcessStartInfo("dotnet", String.Format("""{0}"" --port {1} --data ""{2}"" --script ""{3}""", dll, puerto, archivo, Path.Combine(Raiz, "db", "schema.sql"))) With {.UseShellExecute = False})
        ' Pooling=false makes every Close release its socket at once. ConfiguracionTests.Abiertas
        ' relies on this when it counts established TCP connections to this port.
        Conexion = "Data Source=127.0.0.1," & puerto & ";Initial Catalog=INTEGRADOR;User ID=sa;Password=x;Pooling=false"
        Dim limite As Date = Now.AddSeconds(60)
        Do
            ' Until the 60-second deadline, the exception filter swallows each SqlException and
            ' retries every 300 ms. Once the deadline passes, the filter is false, so the
            ' SqlException escapes and fixture construction fails.
            Try
                Using cn As New SqlConnection(Conexion)
                    cn.Open()
                End Using
                Exit Do
            Catch ex As SqlException When Now < limite
                Threading.Thread.Sleep(300)
            End Try
        Loop
        ' Only ConnectionStrings:Conect is replaced; the rest of the JSON is kept. If the file has
        ' no ConnectionStrings object, the indexer yields Nothing and the assignment throws.
        Dim ajustes As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "appsettings.json")
        Dim json As JObject = JObject.Parse(File.ReadAllText(ajustes))
        json("ConnectionStrings")("Conect") = Conexion
        File.WriteAllText(ajustes, json.ToString())
    End Sub

    ''' <summary>Runs test data (T-SQL) against the stand-in.</summary>
    Public Sub Ejecutar(sql As String)
        Using cn As New SqlConnection(Conexion)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. It returns Nothing when there are
    ''' no rows and DBNull.Value when that cell is NULL, which callers compare against directly.
    ''' </summary>
    Public Function Valor(sql As String) As Object
        Using cn As New SqlConnection(Conexion)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A port nothing listens on now, for a stand-in to take.</summary>
    Public Shared Function PuertoLibre() As Integer
        ' Port 0 makes the OS choose an unused loopback port. The listener is stopped before
        ' returning so that the stub process can bind that same port.
        Dim oyente As New TcpListener(IPAddress.Loopback, 0)
        oyente.Start()
        Dim puerto As Integer = CType(oyente.LocalEndpoint, IPEndPoint).Port
        oyente.Stop()
        Return puerto
    End Function

    Private Shared Function BuscarRaiz() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Each pass strips a trailing separator and moves to the parent folder, until it reaches
        ' the folder that holds Integrador.sln.
        Do Until File.Exists(Path.Combine(dir, "Integrador.sln"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The stub is killed only if it is still running, since Kill on an exited process throws.
        If Not proceso.HasExited Then proceso.Kill()
    End Sub
End Class

''' <summary>
''' xUnit builds a single BaseDeDatos for all classes tagged Collection("BD") and disposes it after
''' the last of them. Those classes therefore share one database, and tests in it do not run in
''' parallel with each other.
''' </summary>
<CollectionDefinition("BD")>
Public Class ColeccionBD
    Implements ICollectionFixture(Of BaseDeDatos)
End Class
