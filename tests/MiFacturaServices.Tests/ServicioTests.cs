/*
 * Tests run against the service process of the "MiFactura" collection, whose data folder is seeded
 * with two approved documents, CdcConsulta and CdcAnular. Nothing here touches the database. The
 * theories pin the service's replies for fixed RUC numbers. Failures are produced with a refused
 * port from PuertoLibre or with a TcpListener that never answers. Anular_DocumentoAprobado changes
 * the shared service state: from then on CdcAnular is cancelled for the rest of this collection.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Xml;
using Xunit;

namespace MiFacturaServices.Tests
{
    /// <summary>
    /// The calls to the e-invoicing service whose paths write nothing to the database: RUC queries,
    /// the query by CDC, cancelling a document, and the request timeout.
    /// </summary>
    [Collection("MiFactura")]
    public class ServicioTests
    {
        /// <summary>
        /// This is the "MiFactura" collection's own instance. It is separate from the one
        /// ColeccionBD creates.
        /// </summary>
        private readonly ServicioMiFactura servicio;

        public ServicioTests(ServicioMiFactura servicio)
        {
            this.servicio = servicio;
        }

        [Theory]
        [InlineData("80000001-3", true)]
        [InlineData("2345678", false)]       // suspended
        public void ConsultarRuc_SoloUnContribuyenteActivoEsValido(string ruc, bool valido)
        {
            Assert.Equal(valido, new RucConsulta(servicio.Url).ConsultarRuc(ruc, 1));
        }

        [Theory]
        [InlineData("80000001-3", "EMPRESA DEMO S.A.")]
        [InlineData("2345678", "BENITEZ ROJAS, MARIA")]
        [InlineData("3456789", "COMERCIAL SAN JOSE")]
        [InlineData("9999999", "NO_EXISTE")]
        public void ConsultarRucConReintento_DevuelveLaRazonSocial(string ruc, string esperado)
        {
            // An unknown RUC returns the string NO_EXISTE, not null or an empty string.
            Assert.Equal(esperado, new RucConsulta(servicio.Url).ConsultarRucConReintento(ruc, 1));
        }

        [Theory]
        [InlineData("80000001-3", "ACTIVO")]
        [InlineData("2345678", "SUSPENSION_TEMPORAL")]
        [InlineData("3456789", "CANCELADO_DEFINITIVO")]
        [InlineData("9999999", "")]          // the method looks for "NO EXISTE"; the service says NO_EXISTE
        public void EstadoRuc_DevuelveElEstado(string ruc, string esperado)
        {
            Assert.Equal(esperado, new RucConsulta(servicio.Url).EstadoRuc(ruc, 1));
        }

        [Fact]
        public void RetornoClienteDatos_DevuelveLosDatosDelContribuyente()
        {
            var rc = new RucConsulta(servicio.Url);
            RucConsulta.DatosRuc datos = rc.RetornoClienteDatos("80000001-3", 1);
            Assert.Equal("EXISTE", datos.Conexion);
            // The check digit is dropped from the returned RUC. The next two lines compare the
            // short state code with its text.
            Assert.Equal("80000001", datos.Ruc);
            Assert.Equal("EMPRESA DEMO S.A.", datos.RazonSocial);
            Assert.Equal("ACT", datos.EstadoRuc);
            Assert.Equal("ACTIVO", datos.EstadoRucTxT);

            RucConsulta.DatosRuc desconocido = rc.RetornoClienteDatos("9999999", 1);
            // For an unknown RUC, Ruc echoes the input and RazonSocial is empty.
            Assert.Equal("NO_EXISTE", desconocido.Conexion);
            Assert.Equal("9999999", desconocido.Ruc);
            Assert.Equal("", desconocido.RazonSocial);
        }

        [Fact]
        public void RucConsulta_Necesito_DevuelveElEnlaceQrDelXmlFirmado()
        {
            const string enlace = "https://ekuatia.set.gov.py/consultas/qr?nVersion=150&Id=" + ServicioMiFactura.CdcConsulta;
            var firmado = new XmlDocument();
            // The signed XML uses a default namespace, and & is written as &amp; so that the
            // document parses.
            firmado.LoadXml("<rDE xmlns='http://ekuatia.set.gov.py/sifen/xsd'><DE Id='" + ServicioMiFactura.CdcConsulta +
                "'/><gCamFuFD><dCarQR>" + enlace.Replace("&", "&amp;") + "</dCarQR></gCamFuFD></rDE>");
            var rc = new RucConsulta(servicio.Url);
            // Necesito finds dCarQR even though the element sits in the default namespace.
            Assert.Equal(enlace, rc.Necesito(firmado));
            // The last child is gCamFuFD. Without it, Necesito returns an empty string rather than
            // null.
            firmado.DocumentElement.RemoveChild(firmado.DocumentElement.LastChild);
            Assert.Equal("", rc.Necesito(firmado));
        }

        [Fact]
        public void ConsultaFacturaXCdc_Encontrado_DevuelveLaRespuestaOriginalYNecesitoSuFecha()
        {
            var consulta = new ReEnvio_ReConsulta(servicio.Url);
            ReEnvio_ReConsulta r = consulta.ConsultaFacturaXCdc(ServicioMiFactura.CdcConsulta, "KudeFE");
            Assert.Equal("CDC encontrado", r.ExisteComprobante);
            var original = new XmlDocument();
            // FechaProceso holds the whole original answer as XML, and Necesito extracts the
            // processing date from it.
            original.LoadXml(r.FechaProceso);
            Assert.Equal(ServicioMiFactura.FechaProceso, consulta.Necesito(original));
            // A document without the date gives an empty string.
            Assert.Equal("", consulta.Necesito(new XmlDocument { InnerXml = "<vacio/>" }));
        }

        [Fact]
        public void ConsultaFacturaXCdc_CdcDesconocidoOServicioCaido_Devuelve0()
        {
            ReEnvio_ReConsulta r = new ReEnvio_ReConsulta(servicio.Url).ConsultaFacturaXCdc("01800000013001001999999912024121510000000011", "KudeFE");
            // An unknown CDC gives "0" with FechaProceso null, and the refused port below also
            // gives "0", so the two cases cannot be told apart from the result.
            Assert.Equal("0", r.ExisteComprobante);
            Assert.Null(r.FechaProceso);

            r = new ReEnvio_ReConsulta("http://127.0.0.1:" + Suplente.PuertoLibre() + "/").ConsultaFacturaXCdc(ServicioMiFactura.CdcConsulta, "KudeFE");
            Assert.Equal("0", r.ExisteComprobante);
        }

        [Fact]
        public void ConsultarRuc_ServicioCaido_DevuelveFalse()
        {
            Assert.False(new RucConsulta("http://127.0.0.1:" + Suplente.PuertoLibre() + "/").ConsultarRuc("80000001-3", 1));
        }

        [Fact]
        public void Anular_DocumentoAprobado_DevuelveTrueYElServicioLoCancela()
        {
            // Cancelling CdcAnular changes the shared service data. The query that follows shows
            // the document's state as CANCELADO.
            Assert.True(new Ws(servicio.Url).Anular(124, ServicioMiFactura.CdcAnular, "Error en el precio", 1, 2));
            ReEnvio_ReConsulta r = new ReEnvio_ReConsulta(servicio.Url).ConsultaFacturaXCdc(ServicioMiFactura.CdcAnular, "KudeFE");
            Assert.Contains("<ns2:dEstRes>CANCELADO</ns2:dEstRes>", r.FechaProceso);
        }

        [Fact]
        public void Anular_MotivoConSignosDeMarcado_ElServicioLoCancela()
        {
            // The motive contains <, & and >, so the request must carry them escaped for the
            // service to accept it.
            Assert.True(new Ws(servicio.Url).Anular(123, ServicioMiFactura.CdcConsulta, "Precio <10% & sin IVA>", 1, 2));
        }

        [Fact]
        public void TiempoEspera_EsElLimiteDeCadaPedido()
        {
            // A server that takes the connection and never answers.
            var mudo = new TcpListener(IPAddress.Loopback, 0);
            // Port 0 lets the system choose the port. No connection is ever accepted or answered,
            // so the client connects and then waits.
            mudo.Start();
            try
            {
                // tiempoespera is static and global, so it is put back to 0 in finally, otherwise
                // later tests would inherit 1500 ms.
                Configuracion.tiempoespera = 1500;
                var reloj = Stopwatch.StartNew();
                ReEnvio_ReConsulta r = new ReEnvio_ReConsulta("http://127.0.0.1:" + ((IPEndPoint)mudo.LocalEndpoint).Port + "/")
                    .ConsultaFacturaXCdc(ServicioMiFactura.CdcConsulta, "KudeFE");
                reloj.Stop();
                Assert.Equal("0", r.ExisteComprobante);
                // The lower bound shows the call really waited. The upper bound fails a call that
                // ignores the limit and waits much longer.
                Assert.InRange(reloj.Elapsed.TotalSeconds, 1.0, 15.0);
            }
            finally
            {
                Configuracion.tiempoespera = 0;
                mudo.Stop();
            }
        }
    }
}
