/*
 * Fixtures run helper programs built under stubs/ as child dotnet processes, each on its own
 * loopback port. Suplente finds the repository root by walking up to Integrador.sln, starts the
 * dll, polls the port until a connection succeeds, and kills the process in Dispose.
 * ServicioMiFactura seeds a temp folder before the base constructor starts its process.
 * BaseDeDatos gives its process a temp database file and db/schema.sql, and rewrites
 * appsettings.json so the code under test connects to it.
 */
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;

namespace MiFacturaServices.Tests
{
    /// <summary>
    /// Starts a stand-in of stubs/ (a net10.0 console) on a free port, waits until it accepts
    /// connections, and stops it at the end.
    /// </summary>
    public abstract class Suplente : IDisposable
    {
        /// <summary>
        /// Computed once for the whole test run.
        /// </summary>
        public static readonly string Raiz = BuscarRaiz();
        /// <summary>
        /// The field initializer runs before the constructor body, so the port is known when the
        /// command line is built.
        /// </summary>
        public readonly int Puerto = PuertoLibre();
        private readonly Process proceso;

        protected Suplente(string nombre, string argumentos)
        {
            // Only the Debug net10.0 build output is used, so the stubs must be built that way
            // first.
            string dll = Path.Combine(Raiz, "stubs", nombre, "bin", "Debug", "net10.0", nombre + ".dll");
            proceso = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --port {Puerto} {argumentos}") { UseShellExecute = false });
            DateTime limite = DateTime.Now.AddSeconds(60);
            while (true)
            {
                try
                {
                    // A successful connect disposes the client and breaks out of the loop.
                    using (new TcpClient("127.0.0.1", Puerto)) break;
                }
                catch (SocketException) when (DateTime.Now < limite && !proceso.HasExited)
                {
                    // The filter keeps retrying every 300 ms only while the 60-second limit has
                    // not passed and the process is still running. Otherwise the SocketException
                    // leaves the constructor and the fixture fails.
                    Thread.Sleep(300);
                }
            }
        }

        /// <summary>A port nobody listens on (a refused connection).</summary>
        public static int PuertoLibre()
        {
            // Port 0 lets the system pick a free port. After Stop, nothing listens there, until
            // something else binds it.
            var oyente = new TcpListener(IPAddress.Loopback, 0);
            oyente.Start();
            int puerto = ((IPEndPoint)oyente.LocalEndpoint).Port;
            oyente.Stop();
            return puerto;
        }

        private static string BuscarRaiz()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            // If Integrador.sln is never found, GetDirectoryName eventually returns null and
            // Path.Combine throws.
            while (!File.Exists(Path.Combine(dir, "Integrador.sln")))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
            return dir;
        }

        public void Dispose()
        {
            // The HasExited check avoids Kill throwing on a process that has already ended.
            if (!proceso.HasExited) proceso.Kill();
        }
    }

    /// <summary>
    /// The e-invoicing service stand-in (stubs/MiFactura), started with a fresh data folder that
    /// already holds two approved documents.
    /// </summary>
    public class ServicioMiFactura : Suplente
    {
        public const string CdcConsulta = "01800000013001001000012312024121510000000018";
        public const string CdcAnular = "01800000013001001000012412024121510000000029";
        public const string FechaProceso = "2024-12-15T10:30:00";

        /// <summary>
        /// Sembrar runs while the base-call arguments are evaluated, so the data folder exists
        /// before the process starts.
        /// </summary>
        public ServicioMiFactura() : base("MiFactura", "--data \"" + Sembrar() + "\"") { }

        public string Url => "http://127.0.0.1:" + Puerto + "/ws/SifenWS";

        private static string Sembrar()
        {
            string carpeta = Path.Combine(Path.GetTempPath(), "mifactura-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpeta);
            // The JSON is built by concatenation. None of the values passed in contain quotes, so
            // they need no escaping.
            string Documento(long id, string cdc, string numero) =>
                "{\"Id\":" + id + ",\"Cdc\":\"" + cdc + "\",\"Tipo\":\"1\",\"Establecimiento\":\"001\",\"Punto\":\"001\",\"Numero\":\"" + numero +
                "\",\"Timbrado\":\"12345678\",\"Estado\":\"APROBADO\",\"EstadoAnulacion\":\"NO_ANULADO\",\"Motivo\":null,\"FechaProceso\":\"" +
                FechaProceso + "\",\"XmlFirmado\":\"\",\"Kude\":\"\"}";
            // Two approved documents, 1001 with CdcConsulta and 1002 with CdcAnular, both with the
            // date FechaProceso.
            File.WriteAllText(Path.Combine(carpeta, "documentos.json"),
                "[" + Documento(1001, CdcConsulta, "0000123") + "," + Documento(1002, CdcAnular, "0000124") + "]");
            return carpeta;
        }
    }

    /// <summary>
    /// The SQL Server stand-in (stubs/SqlServer) with a fresh file and db/schema.sql; appsettings.json
    /// beside the test assemblies is pointed at it.
    /// </summary>
    public class BaseDeDatos : Suplente
    {
        /// <summary>
        /// Each instance gets a new temp database file, and the process applies db/schema.sql to
        /// it.
        /// </summary>
        public BaseDeDatos() : base("SqlServer", "--data \"" + Path.Combine(Path.GetTempPath(), "integrador-" + Guid.NewGuid().ToString("N") + ".db") +
            "\" --script \"" + Path.Combine(Raiz, "db", "schema.sql") + "\"")
        {
            // The fixture is built before any test of its collection runs, so the rewritten
            // connection string is in place when the code under test reads it.
            string ajustes = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "appsettings.json");
            JObject json = JObject.Parse(File.ReadAllText(ajustes));
            json["ConnectionStrings"]["Conect"] = Conexion;
            File.WriteAllText(ajustes, json.ToString());
        }

        /// <summary>
        /// Pooling=false makes each closed connection end its socket, which is what the connection
        /// count in BaseDeDatosTests relies on.
        /// </summary>
        public string Conexion => "Data Source=127.0.0.1," + Puerto + ";Initial Catalog=INTEGRADOR;User ID=sa;Password=x;Pooling=false";

        /// <summary>
        /// Opens a new connection for each call and returns the first column of the first row, or
        /// null when there are no rows.
        /// </summary>
        public object Valor(string sql)
        {
            using (var cn = new SqlConnection(Conexion))
            using (var cmd = new SqlCommand(sql, cn))
            {
                cn.Open();
                return cmd.ExecuteScalar();
            }
        }

        public void Ejecutar(string sql) => Valor(sql);
    }

    [CollectionDefinition("MiFactura")]
    public class ColeccionMiFactura : ICollectionFixture<ServicioMiFactura> { }

    /// <summary>
    /// This collection takes both fixtures. Its ServicioMiFactura is a separate instance with
    /// separately seeded data.
    /// </summary>
    [CollectionDefinition("BD")]
    public class ColeccionBD : ICollectionFixture<ServicioMiFactura>, ICollectionFixture<BaseDeDatos> { }
}
