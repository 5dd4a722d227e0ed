/*
 * Tests here run Funcion, Ws and RucConsulta against the database process and the service process
 * of the "BD" collection, then read back what they wrote through BaseDeDatos.Valor. Failures are
 * provoked in four ways: a refused port (Caido), an empty link, a nine-digit RUC, or a local
 * HttpListener that sends one hand-written SOAP reply. Each case then checks the
 * LOG_FAC_ELECTRONICA line that the failure left. Each test uses its own document codes and RUC
 * numbers, so rows from different tests never meet in the shared database.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace MiFacturaServices.Tests
{
    /// <summary>
    /// What MiFacturaServices writes to the database: the answer's KuDE and signed XML on the document, and the
    /// service errors in LOG_FAC_ELECTRONICA (from Ws.Anular and the RUC queries).
    /// </summary>
    [Collection("BD")]
    public class BaseDeDatosTests
    {
        /// <summary>
        /// Both fixtures come from ColeccionBD and are shared by every test of the collection. The
        /// database keeps the rows of earlier tests.
        /// </summary>
        private readonly ServicioMiFactura servicio;
        private readonly BaseDeDatos bd;

        /// <summary>
        /// xUnit builds a new instance for each test but passes the same two collection fixtures
        /// every time.
        /// </summary>
        public BaseDeDatosTests(ServicioMiFactura servicio, BaseDeDatos bd)
        {
            this.servicio = servicio;
            this.bd = bd;
        }

        /// <summary>
        /// Each read takes a new port from PuertoLibre, which nothing listens on, so a call to this
        /// URL fails with a refused connection.
        /// </summary>
        private string Caido => "http://127.0.0.1:" + Suplente.PuertoLibre() + "/";

        /// <summary>The log line of one document (or RUC) and movement type, or null.</summary>
        private string Log(long codigo, long codtipomov) =>
            bd.Valor("SELECT DESCRIPCION FROM LOG_FAC_ELECTRONICA WHERE CODIGO = " + codigo + " AND CODTIPOMOV = " + codtipomov) as string;

        [Fact]
        public void InsertarLog_E_InsertarLogRuc_GuardanLaLinea()
        {
            var f = new Funcion();
            // The message has single quotes, and the assertion below expects them stored as double
            // quotes.
            f.InsertarLog("Rechazo del 'servicio'", 401, 2);
            Assert.Equal("Rechazo del \"servicio\"", Log(401, 2));
            // The count of 1 shows that the call adds exactly one row for code 401, and that the
            // row gets a recording date in FECGRA.
            Assert.Equal(1, Convert.ToInt32(bd.Valor("SELECT COUNT(*) FROM LOG_FAC_ELECTRONICA WHERE CODIGO = 401 AND FECGRA IS NOT NULL")));

            // The second argument becomes CODTIPOMOV and the RUC text becomes CODIGO, which is why
            // Log reads (4000001, 99).
            f.InsertarLogRuc("RUC sin respuesta", 99, "4000001");
            Assert.Equal("RUC sin respuesta", Log(4000001, 99));
        }

        [Fact]
        public void InsertarLogRuc_RucConDigitoVerificador_GuardaElRuc()
        {
            // "80000001-3" is stored under CODIGO 80000001, so the part after the dash is dropped
            // before the numeric code is written.
            new Funcion().InsertarLogRuc("RUC sin respuesta", 99, "80000001-3");
            Assert.Equal("RUC sin respuesta", Log(80000001, 99));
        }

        /// <summary>Connections of this process still open to the SQL stand-in.</summary>
        private int Conexiones() => IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
            .Count(c => c.RemoteEndPoint.Port == bd.Puerto && c.State == TcpState.Established);

        [Fact]
        public void InsertarKuDE_InsertarLog_InsertarLogRuc_CierranSuConexion()
        {
            // Row 504 must exist so that the movement-type-2 update has something to change.
            bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA) VALUES (504, 1)");
            // Counting works because the connection string written to appsettings.json has
            // Pooling=false: a closed connection drops its socket, and a connection left open
            // would raise the count.
            int antes = Conexiones();
            var f = new Funcion();
            f.InsertarKuDE("'S3VERQ=='", "'PHJERT4='", "'1001'", "'true'", 504, 2);
            // Movement type 9 sends the call down its error path, so that path's connection is
            // counted too.
            f.InsertarKuDE("'S3VERQ=='", "'PHJERT4='", "'1001'", "'true'", 504, 9);   // fails and logs
            f.InsertarLog("Rechazo", 504, 2);
            f.InsertarLogRuc("RUC sin respuesta", 99, "4000005");
            Assert.Equal(antes, Conexiones());
        }

        [Fact]
        public void InsertarKuDE_GuardaLaRespuestaEnElDocumento()
        {
            // InsertarKuDE updates an existing VENTAS row, so the row is inserted first.
            bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA) VALUES (501, 1)");
            // The arguments arrive already as SQL literals with their quotes, and the stored
            // values (checked below) come without them.
            new Funcion().InsertarKuDE("'S3VERQ=='", "'PHJERT4='", "'1001'", "'true'", 501, 2);
            Assert.Equal("S3VERQ==", bd.Valor("SELECT KUDE FROM VENTAS WHERE CODVENTA = 501"));
            Assert.Equal("PHJERT4=", bd.Valor("SELECT XML_FIRMADO FROM VENTAS WHERE CODVENTA = 501"));
            Assert.Equal("1001", bd.Valor("SELECT ID_ELECTRONICA FROM VENTAS WHERE CODVENTA = 501"));
            Assert.Equal("true", bd.Valor("SELECT MIFACTURA_OK FROM VENTAS WHERE CODVENTA = 501"));

            // An answer without KuDE leaves NULL.
            new Funcion().InsertarKuDE("NULL", "'PHJERT4='", "'1001'", "'true'", 501, 2);
            // The bare word NULL is written as SQL NULL, which ExecuteScalar returns as
            // DBNull.Value rather than null.
            Assert.Equal(DBNull.Value, bd.Valor("SELECT KUDE FROM VENTAS WHERE CODVENTA = 501"));
        }

        [Fact]
        public void InsertarKuDE_TipoDeMovimientoDesconocido_RegistraElError()
        {
            // No VENTAS row 502 exists, and movement type 9 makes the update fail. The logged
            // description mentions UPDATE.
            new Funcion().InsertarKuDE("'S3VERQ=='", "'PHJERT4='", "'1001'", "'true'", 502, 9);
            Assert.Contains("UPDATE", Log(502, 9));
        }

        [Fact]
        public void ProcesarLotePorFactura_RespuestaSinXmlFirmado_DevuelveFalseYNoGuardaNada()
        {
            // Row 503 starts with MIFACTURA_OK unset, and the final assertion checks that it stays
            // DBNull.
            bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, XML_DATA) VALUES (503, 1, '<rDE/>')");
            // A service that accepts the document but leaves out the signed XML.
            string url = "http://127.0.0.1:" + Suplente.PuertoLibre() + "/";
            var oyente = new HttpListener();
            oyente.Prefixes.Add(url);
            oyente.Start();
            // The task serves exactly one request (one GetContext). Its reply has ok true and id
            // 1003 but no signed-XML node.
            Task.Run(() =>
            {
                HttpListenerContext ctx = oyente.GetContext();
                byte[] respuesta = Encoding.UTF8.GetBytes("<S:Envelope xmlns:S='http://schemas.xmlsoap.org/soap/envelope/'><S:Body>" +
                    "<ns2:procesarLotePorFacturaResponse xmlns:ns2='http://ws.efactura.isaltda.py/'><ns2:ok>true</ns2:ok><ns2:id>1003</ns2:id>" +
                    "</ns2:procesarLotePorFacturaResponse></S:Body></S:Envelope>");
                ctx.Response.OutputStream.Write(respuesta, 0, respuesta.Length);
                ctx.Response.Close();
            });
            // Stop sits in finally so the listener releases its port even when the assertion
            // fails.
            try
            {
                // .Result blocks until the call finishes. The same local URL is passed to the
                // constructor and as the last argument.
                Assert.False(new Ws(url).ProcesarLotePorFactura(503, "KudeFE", 1, 2, url).Result);
            }
            finally
            {
                oyente.Stop();
            }
            // The whole reply is logged under document 503 and movement type 2, so the id from the
            // answer appears in the line.
            Assert.Contains("<ns2:id>1003</ns2:id>", Log(503, 2));
            Assert.Equal(DBNull.Value, bd.Valor("SELECT MIFACTURA_OK FROM VENTAS WHERE CODVENTA = 503"));
        }

        [Fact]
        public void Anular_ErroresDelServicio_DevuelvenFalseYQuedanEnElLog()
        {
            const string desconocido = "01800000013001001999999912024121510000000011";
            Assert.False(new Ws(servicio.Url).Anular(301, desconocido, "Error en el precio", 1, 2));
            Assert.Equal("CDC inexistente: " + desconocido + "1", Log(301, 2));

            Assert.False(new Ws(servicio.Url).Anular(302, ServicioMiFactura.CdcConsulta, "", 1, 2));
            Assert.Contains("motivo", Log(302, 2));

            // The first cancellation succeeds and the second one, for the same CDC, is refused.
            // This order depends on this collection's own service instance, whose seeded CdcAnular
            // has not been cancelled by ServicioTests.
            Assert.True(new Ws(servicio.Url).Anular(303, ServicioMiFactura.CdcAnular, "Error en el precio", 1, 2));
            Assert.False(new Ws(servicio.Url).Anular(303, ServicioMiFactura.CdcAnular, "Error en el precio", 1, 2));
            Assert.Contains("ya fue anulado", Log(303, 2));

            // With the connection refused, the test checks only that the logged line ends in " 2".
            Assert.False(new Ws(Caido).Anular(304, ServicioMiFactura.CdcConsulta, "Error en el precio", 1, 2));
            Assert.EndsWith(" 2", Log(304, 2));
        }

        [Fact]
        public void RucConsulta_SinEnlace_NoConsultaYLoRegistra()
        {
            // With an empty link no request is sent. Each method returns its own marker and logs
            // the same text.
            var rc = new RucConsulta("");
            Assert.False(rc.ConsultarRuc("5000001", 1));
            Assert.Equal("SIN_ENLACE", rc.ConsultarRucConReintento("5000002", 1));
            Assert.Equal("SIN_ENLACE", rc.EstadoRuc("5000003", 1));
            Assert.Equal("NO_EXISTE_ENLACE", rc.RetornoClienteDatos("5000004", 1).Conexion);
            Assert.Equal("No existe el enlace en BD", Log(5000001, 1));
            Assert.Equal("No existe el enlace en BD", Log(5000002, 1));
            Assert.Equal("No existe el enlace en BD", Log(5000003, 1));
            // RetornoClienteDatos logs under movement type 99 even though 1 was passed.
            Assert.Equal("No existe el enlace en BD", Log(5000004, 99));
        }

        [Fact]
        public void RucConsulta_ErrorDelServicio_DevuelveErrorYLoRegistra()
        {
            // Nine digits: the service refuses the RUC with ns2:mensajeError.
            var rc = new RucConsulta(servicio.Url);
            // The same refusal maps to a different value in each method: false, ERROR_CONSULTA,
            // "Error en la Conexion" and ERROR.
            Assert.False(rc.ConsultarRuc("100000001", 1));
            Assert.Equal("ERROR_CONSULTA", rc.ConsultarRucConReintento("100000002", 1));
            Assert.Equal("Error en la Conexion", rc.EstadoRuc("100000003", 1));
            Assert.Equal("ERROR", rc.RetornoClienteDatos("100000004", 1).Conexion);
            Assert.Contains("100000001", Log(100000001, 1));
            Assert.Contains("100000002", Log(100000002, 1));
            Assert.Contains("100000003", Log(100000003, 1));
            Assert.Contains("100000004", Log(100000004, 99));
        }

        [Fact]
        public void RucConsulta_ServicioCaido_DevuelveErrorYLoRegistra()
        {
            // A refused connection, unlike a refused RUC, makes RetornoClienteDatos answer
            // No_Existe_Conexion.
            var rc = new RucConsulta(Caido);
            Assert.Equal("ERROR_CONSULTA", rc.ConsultarRucConReintento("6000002", 1));
            Assert.Equal("ERROR_CONSULTA", rc.EstadoRuc("6000003", 1));
            RucConsulta.DatosRuc datos = rc.RetornoClienteDatos("6000004", 1);
            Assert.Equal("No_Existe_Conexion", datos.Conexion);
            // The company name is an empty string, not null, so callers can use it without a null
            // check.
            Assert.Equal("", datos.RazonSocial);
            // For the retrying query, the logged text includes the name of the request that
            // failed.
            Assert.Contains("consultaRucRequest", Log(6000002, 1));
            Assert.NotNull(Log(6000003, 1));
            Assert.NotNull(Log(6000004, 99));
        }
    }
}
