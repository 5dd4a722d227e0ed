/*
 * Queries an electronic invoicing SOAP service, either by document number or by CDC, and copies
 * selected values of its reply into a new ReEnvio_ReConsulta. Each query builds the envelope as a
 * string, posts it with RestSharp to Url using Configuracion.tiempoespera as timeout, loads the
 * body as XML and reads nodes by prefixed name through the funcion helper. Failures are not thrown
 * but reported as "0" in Resultado or ExisteComprobante. Url must be set, by the one-argument
 * constructor or the property, before calling a query; the returned objects have no Url. Every
 * step is appended to a private log and echoed to the console.
 */
using RestSharp;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Net;
using System.Xml;
using BD;
using Funcion;

namespace MiFacturaServices
{
    public class ReEnvio_ReConsulta
    {
        /// <summary>
        /// Grows with every Addlog call on this instance and is never cleared here, so it spans all
        /// queries made with the same object.
        /// </summary>
        private string log = "";
        private int intentos = 0;
        /// <summary>
        /// Supplies ExistNode, GetValue and NodoQR, the only means used here to read nodes from a
        /// reply.
        /// </summary>
        MiFacturaServices.Funcion funcion = new MiFacturaServices.Funcion();
        global::Funcion.Sistema sistema = new global::Funcion.Sistema();
        int maxIntentos = 1;
        MineNex.Ventas mineNex = new MineNex.Ventas();
        /// <summary>
        /// The only constructor that sets Url, which both query methods post to.
        /// </summary>
        public ReEnvio_ReConsulta(string url)
        {
            this.Url = url;
        }
        public string Url { get; set; }
        /// <summary>
        /// Fills the result fields directly; Url stays null, so an object built this way cannot run
        /// a query until Url is assigned.
        /// </summary>
        public ReEnvio_ReConsulta(string _XML_FIRMADO, string _ID_ELECTRONICA, string _CDC, string _KUDE, string _Resultado, string _Estado, string _EstadoProceso, string _fechaproceso, string _existecomprobante)
        {
            XML_FIRMADO = _XML_FIRMADO;
            ID_ELECTRONICA = _ID_ELECTRONICA;
            CDC = _CDC;
            KUDE = _KUDE;
            Resultado = _Resultado;
            Estado = _Estado;
            EstadoProceso = _EstadoProceso;
            FechaProceso = _fechaproceso;
            ExisteComprobante = _existecomprobante;
        }
        public ReEnvio_ReConsulta()
        {
        }

        public string XML_FIRMADO { get; set; }
        public string ID_ELECTRONICA { get; set; }
        public string CDC { get; set; }
        public string KUDE { get; set; }
        public string Resultado { get; set; }
        public string Estado { get; set; }
        public string EstadoProceso { get; set; }
        public string FechaProceso { get; set; }
        public string ExisteComprobante { get; set; }
        
        /// <summary>
        /// Hace una consulta de estado de la factura con el Web Services
        /// </summary>
        /// <returns>Devuelve la clase ReEnvio_ReConsulta con los datos actualizados</returns>
        public ReEnvio_ReConsulta ConsultaEstadoFactura(string establecimiento, string puntoexp, string nrotimbrado, string idcomprobante, short tipocomprobante)
        {
            // Results go into this new object, not into the current one, whose only change is the
            // log.
            ReEnvio_ReConsulta REReConsulta = new ReEnvio_ReConsulta();
            Addlog("--Armando cuerpo de consulta");
            // The five arguments become the text of the consultaRequest elements; the two retornar
            // flags ask the service to send the KuDE and signed XML that later fill KUDE and
            // XML_FIRMADO.
            string Body = " <soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ws=\"http://ws.efactura.isaltda.py/\"> " +
            "<soapenv:Header/>" +
            "    <soapenv:Body>" +
            "      <ws:consultaRequest>" +
            "         <ws:establecimiento>" + establecimiento + "</ws:establecimiento>" +
            "         <ws:puntoExpedicion>" + puntoexp + "</ws:puntoExpedicion>" +
            "         <ws:timbrado>" + nrotimbrado + "</ws:timbrado>" +
            "         <ws:numeroTipoDocumento>" +
            "                    <ws:numero>" + idcomprobante + "</ws:numero>" + // idcomprobante
            "                    <ws:tipo>" + tipocomprobante.ToString() + "</ws:tipo>" + // tipocomprobante
            "        </ws:numeroTipoDocumento>" +
            "        <ws:retornarKuDE>true</ws:retornarKuDE>" +
            "        <ws:retornarXmlFirmado>true</ws:retornarXmlFirmado>" +
            "      </ws:consultaRequest>" +
            "    </soapenv:Body>" +
            "</soapenv:Envelope>";
            Addlog("+Armado");
            Addlog("+Armado");
            Addlog("--Creando cliente y peticion para conectar con la Web Service");
            var client = new RestClient(this.Url);
            client.Timeout = Configuracion.tiempoespera;
            var request = new RestRequest(Method.POST);

            client.FollowRedirects = true;
            // Follows at most one redirect before returning whatever response was reached.
            client.MaxRedirects = 1;
            request.AddHeader("Content-Type", "text/xml; charset=utf-8");
            request.AddParameter("text/xml; charset=utf-8", Body, ParameterType.RequestBody);
            // Sets TLS 1.2 for the whole process through ServicePointManager, not just this
            // client; it is set again on each call, before Execute.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            Addlog("+Creado");
            Addlog("--Enviando peticion");

            var respuesta = client.Execute(request);

            Addlog("+Respuesta recibida, estado <<" + respuesta.StatusCode.ToString() + ">>");
            XmlDocument responseXml = new XmlDocument();
            // IsSuccessful requires a completed response with a 2xx status; anything else falls to
            // the else branch with Resultado "0".
            if (respuesta.IsSuccessful)
            {
                Addlog("+La respuesta fue exitosa");
                Addlog("--Cargando XML");
                try
                {
                    responseXml.LoadXml(respuesta.Content);
                }
                catch (Exception ex)
                {
                    Addlog("<<Error cargando el XML>>" + Environment.NewLine + "<" + ex.Message + "> ");
                    REReConsulta.Resultado = "0";
                    return REReConsulta;
                }
                // An error node inside a 2xx reply still counts as failure.
                if (funcion.ExistNode(responseXml,"ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");
                    REReConsulta.Resultado = "0";
                    return REReConsulta;
                }
                // Resultado holds the result count as text, so "0" means both "nothing found" and
                // any failure above. A missing count node gives "", which is not "0", so the
                // fields below are still read. For example, "1" fills them; "0" returns with them
                // null.
                REReConsulta.Resultado = funcion.GetValue(responseXml, "ns2:cantidadResultados") ?? "";
                if (REReConsulta.Resultado == "0")
                    return REReConsulta;

                // Each missing node becomes ""; FechaProceso and ExisteComprobante are never set
                // on this path and stay null.
                REReConsulta.ID_ELECTRONICA = funcion.GetValue(responseXml, "ns2:id") ?? "";
                REReConsulta.CDC = funcion.GetValue(responseXml, "ns2:cdc") ?? "";
                REReConsulta.XML_FIRMADO = funcion.GetValue(responseXml, "ns2:xmlFirmado") ?? "";
                REReConsulta.KUDE = funcion.GetValue(responseXml, "ns2:kuDE") ?? "";
                REReConsulta.EstadoProceso = funcion.GetValue(responseXml, "ns2:estado") ?? "";
                // Estado receives the cancellation status, while EstadoProceso receives the
                // processing status from ns2:estado.
                REReConsulta.Estado = funcion.GetValue(responseXml, "ns2:estadoAnulacion") ?? "";

                return REReConsulta;
            }
            else
            {
                REReConsulta.Resultado =  "0";

                return REReConsulta;
            }

        }
        /// <summary>
        /// Consulta si existe un CDC en la plataforma
        /// </summary>
        /// <param name="cdc_">CDC a consultar</param>
        /// <returns>Devuelve la clase ReEnvio_ReConsulta</returns>
        public ReEnvio_ReConsulta ConsultaFacturaXCdc(string cdc_, string _formato)
        {
            // Success or failure is reported mainly through ExisteComprobante; Resultado is set
            // only when the reply cannot be loaded or carries an error node.
            ReEnvio_ReConsulta REReConsulta = new ReEnvio_ReConsulta();
            Addlog("--Armando cuerpo de consulta");
            // retornarRespuestaOriginal asks for the original reply, which becomes FechaProceso
            // when the CDC is found.
            string Body = " <soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ws=\"http://ws.efactura.isaltda.py/\"> " +
            "<soapenv:Header/> " +
            "<soapenv:Body> " +
            " <ws:consultaPorCDCRequest xmlns=\"http://ws.efactura.isaltda.py/\"> " +
            "        <ws:cdc>" + cdc_ + "</ws:cdc>" +
            "        <ws:retornarRespuestaOriginal>true</ws:retornarRespuestaOriginal>" +
            "</ws:consultaPorCDCRequest>" +
            "</soapenv:Body>" +
            "</soapenv:Envelope>";
            Addlog("+Armado");
            Addlog("+Armado");
            Addlog("--Creando cliente y peticion para conectar con la Web Service");
            var client = new RestClient(this.Url);
            client.Timeout = Configuracion.tiempoespera;
            var request = new RestRequest(Method.POST);

            client.FollowRedirects = true;
            client.MaxRedirects = 1;
            request.AddHeader("Content-Type", "text/xml; charset=utf-8");
            request.AddParameter("text/xml; charset=utf-8", Body, ParameterType.RequestBody);
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            Addlog("+Creado");
            Addlog("--Enviando peticion");

            var respuesta = client.Execute(request);
            string xmlResponse = respuesta.Content;
            Addlog("+Respuesta recibida, estado <<" + respuesta.StatusCode.ToString() + ">>");
            XmlDocument responseXml = new XmlDocument();
            if (respuesta.IsSuccessful)
            {
                Addlog("+La respuesta fue exitosa");
                Addlog("--Cargando XML");
                try
                {
                    responseXml.LoadXml(respuesta.Content);
                }
                catch (Exception ex)
                {
                    // On this path and on the error node path, ExisteComprobante stays null and
                    // Resultado is "0", unlike the not-found and HTTP failure paths.
                    Addlog("<<Error cargando el XML>>" + Environment.NewLine + "<" + ex.Message + "> ");
                    REReConsulta.Resultado =  "0" ;
                    return REReConsulta;
                }
                if (funcion.ExistNode(responseXml, "ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");
                    REReConsulta.Resultado =  "0" ;
                    return REReConsulta;
                }
                
                // Only the exact text "CDC encontrado" counts as found; any other message,
                // including other casing or spacing, leads to "0".
                REReConsulta.ExisteComprobante = funcion.GetValue(responseXml, "ns2:mensajeRespuesta") ?? "";
                if (REReConsulta.ExisteComprobante == "CDC encontrado")
                {
                    // Stores the whole respuestaOriginal text as returned, with no date taken out
                    // of it.
                    REReConsulta.FechaProceso = funcion.GetValue(responseXml, "ns2:respuestaOriginal") ?? "";
                }
                else
                {
                    Addlog("-Error en validaciones de la web service " + Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");
                    REReConsulta.ExisteComprobante =  "0" ;
                    return REReConsulta;
                }
            }
            else
            {
                // On a non-2xx response ExisteComprobante is "0" and Resultado stays null.
                REReConsulta.ExisteComprobante = "0";
            }
            return REReConsulta;
        }
        /// <summary>
        /// Recuperar el valor de OK
        /// </summary>
        /// <param name="xml">Respuesta del WS</param>
        /// <returns>Devuelve el valor entre comillas simple o NULL</returns>
        private string RecuperarOK(XmlDocument xml)
        {
            Addlog("--Recuperando...(ok)");
            // Wraps a present value in single quotes and otherwise gives the bare word NULL, so
            // "true" becomes "'true'"; GetValue runs twice, once to test and once to read.
            return funcion.GetValue(xml, "ns2:ok") != null ? "'"+funcion.GetValue(xml, "ns2:ok")+"'" : "NULL";
        }
        private void Addlog(string linea)
        {
            // Each line gets its own newline, so log keeps one entry per line in call order.
            log += linea + Environment.NewLine;
            Console.WriteLine(linea);
        }
        public string Necesito(XmlDocument nodo1)
        {
            // Takes what NodoQR returns for the dFecProc node and turns null into "", so callers
            // never receive null.
            string resultado = funcion.NodoQR(nodo1, "ns2:dFecProc") ?? "";
            return resultado;
        }
        /// <summary>
        /// Esquema para el Reenvio del Lote
        /// </summary>
        public class ReEnvio2
        {
        }
    }
}
