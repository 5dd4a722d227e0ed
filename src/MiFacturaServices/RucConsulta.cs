/*
 * Queries a SOAP web service about a RUC and turns the reply into a bool, a status or name string,
 * or a DatosRuc object. Each public method follows the same path: build an envelope around the
 * ruc, stop if Url is empty, POST it with RestSharp, load the reply into an XmlDocument, check for
 * an ns2:mensajeError node, then read ns2: nodes through the shared Funcion helper. Failures are
 * written through funcion.InsertarLogRuc, and progress steps go to the per-instance log through
 * Addlog. The methods differ mainly in which nodes they read and which sentinel values they
 * return.
 */
using System;

namespace MiFacturaServices
{
    /// <summary>
    /// Holds the endpoint in Url plus helper objects shared by all calls; one instance keeps adding
    /// to its log text across calls, so reusing it keeps growing that text.
    /// </summary>
    public class RucConsulta
    {
        public RucConsulta(string url)
        {
            this.Url = url;
        }

        public string Url { get; set; }

        /// <summary>
        /// Result container for RetornoClienteDatos. Conexion holds either the service's
        /// codigoRespuesta or a local sentinel such as NO_EXISTE_ENLACE, ERROR or
        /// No_Existe_Conexion, so callers read it before trusting the other fields.
        /// </summary>
        public class DatosRuc
        {
            /// <summary>
            /// Sets four of the five properties; EstadoRucTxT stays null when this constructor is
            /// used.
            /// </summary>
            public DatosRuc(string _Conexion, string _Ruc, string _RazonSocial, string _EstadoRuc)

            {
                this.Conexion = _Conexion;
                this.Ruc = _Ruc;
                this.RazonSocial = _RazonSocial;
                this.EstadoRuc = _EstadoRuc;
            }

            /// <summary>
            /// Used when the fields are filled one by one after parsing the reply.
            /// </summary>
            public DatosRuc()
            {
            }

            public string Conexion { get; set; }
            public string Ruc { get; set; }
            public string RazonSocial { get; set; }
            public string EstadoRuc { get; set; }

            /// <summary>
            /// Holds the text description (descripcionEstadoRuc), while EstadoRuc holds the state
            /// code (codigoEstadoRuc) in RetornoClienteDatos.
            /// </summary>
            public string EstadoRucTxT { get; set; }
        }

        #region Vars

        /// <summary>
        /// Grows by one line per Addlog call and is not cleared anywhere in this class.
        /// </summary>
        private string log = "";

        /// <summary>
        /// Incremented on failed HTTP responses in ConsultarRucConReintento; it lives per instance
        /// and is not reset between calls.
        /// </summary>
        int intentos = 0;

        /// <summary>
        /// Shared helper for XML lookups (ExistNode, GetValue, NodoQR) and for writing error rows
        /// through InsertarLogRuc.
        /// </summary>
        Funcion funcion = new Funcion();
        global::Funcion.Sistema sistema = new global::Funcion.Sistema();

        int maxIntentos = 1;

        MineNex.Ventas mineNex = new MineNex.Ventas();
        #endregion

        #region Consulta RUC
        /// <summary>
        /// Returns true only when codigoRespuesta is EXISTE and descripcionEstadoRuc is ACTIVO.
        /// Every other outcome returns false, including an empty Url, an unsuccessful HTTP
        /// response, unparsable XML and a mensajeError node.
        /// </summary>
        [Obsolete]
        public bool ConsultarRuc(string ruc, short codEmpresa)
        {
            Addlog("--Armando cuerpo de consulta");
            // Same consultaRucRequest envelope as the other methods; the ruc is the only variable
            // part, and retornarRespuestaOriginal is always sent as true.
            string body = " <soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ws=\"http://ws.efactura.isaltda.py/\"> <soapenv:Header/>     <soapenv:Body>         <ws:consultaRucRequest>                     <ws:ruc>" + ruc + "</ws:ruc>                      <ws:retornarRespuestaOriginal>true</ws:retornarRespuestaOriginal>         </ws:consultaRucRequest>     </soapenv:Body> </soapenv:Envelope>";
            Addlog("+Armado");

            Addlog("+Armado");


            Addlog("--Creando cliente y peticion para conectar con la Web Service");

            // An empty Url is logged and rejected before any client is created; each method
            // returns its own sentinel at this point.
            if (Url == "")
            {
                funcion.InsertarLogRuc("No existe el enlace en BD", 1, ruc);
                return false;
            }

            RestSharp.RestClient client = new RestSharp.RestClient(Url); ;
            // The timeout comes from the shared Configuracion setting; with FollowRedirects on and
            // MaxRedirects at 1, at most one redirect is followed.
            client.Timeout = Configuracion.tiempoespera;
            RestSharp.RestRequest request = new RestSharp.RestRequest(RestSharp.Method.POST);

            client.FollowRedirects = true;
            client.MaxRedirects = 1;

            request.AddHeader("Content-Type", "text/xml; charset=utf-8");
            // Adding the body as a RequestBody parameter named with the content type is how
            // RestSharp sends a raw XML payload.
            request.AddParameter("text/xml; charset=utf-8", body, RestSharp.ParameterType.RequestBody);
            // ServicePointManager is process-wide, so this forces TLS 1.2 for later connections in
            // the whole process, not just this request; it has to run before Execute.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;


            Addlog("+Creado");

            Addlog("--Enviando peticion");
            // Execute reports transport errors through the response rather than by throwing, so
            // those cases reach the else branch below.
            RestSharp.IRestResponse response = client.Execute(request);

            Addlog("+Respuesta recibida, estado <<" + response.StatusCode.ToString() + ">>");

            System.Xml.XmlDocument responseXml = new System.Xml.XmlDocument();

            // IsSuccessful needs a 2xx status and a completed transport, so a SOAP fault sent with
            // HTTP 500 takes the else branch.
            if (response.IsSuccessful)
            {
                Addlog("+La respuesta fue exitosa");

                Addlog("--Cargando XML");


                try
                {
                    // Malformed or empty content throws here; that error is written only to the
                    // console log, not through InsertarLogRuc.
                    responseXml.LoadXml(response.Content);
                }
                catch (Exception ex)
                {
                    Addlog("<<Error cargando el XML>>" + System.Environment.NewLine + "<" + ex.Message + "> ");
                    return false;
                }


                Addlog("+XML de respuesta cargado correctamente");
                Addlog("-<Webservice Response Status = " + response.ResponseStatus.ToString() + ">-");

                // A mensajeError node means the service rejected the request; its text is stored
                // through InsertarLogRuc before returning false.
                if (funcion.ExistNode(responseXml, "ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + System.Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");
                    funcion.InsertarLogRuc(funcion.GetValue(responseXml, "ns2:mensajeError"), 1, ruc);
                    return false;
                }
                else
                {
                    // GetValue can yield null for a missing node, so null becomes empty text and
                    // the Equals calls below cannot throw.
                    string Respuesta = funcion.GetValue(responseXml, "ns2:codigoRespuesta") ?? "";
                    string EstadoRuc = funcion.GetValue(responseXml, "ns2:descripcionEstadoRuc") ?? "";
                    // The NO EXISTE and ERROR branches give the same false as the final else. For
                    // example, EXISTE with SUSPENSION TEMPORAL also returns false.
                    if (Respuesta.Equals("NO EXISTE"))
                    {
                        return false;
                    }
                    else if (Respuesta.Equals("ERROR"))
                    {
                        return false;
                    }
                    else if (Respuesta.Equals("EXISTE") && EstadoRuc.Equals("ACTIVO"))
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }

            }
            else
            {
                return false;
            }
        }

        #endregion
        #region Consulta Razon Social y R.U.C

        /// <summary>
        /// Returns the razón social when the RUC exists and is ACTIVO or SUSPENSION TEMPORAL, or
        /// when the state is CANCELADO DEFINITIVO whatever the code. Otherwise it returns a
        /// sentinel: SIN_ENLACE for an empty Url, ERROR_CONSULTA for parse, service or HTTP errors,
        /// NO_EXISTE, or empty text for any other combination. Callers must tell these sentinels
        /// apart from a real name.
        /// </summary>
        [Obsolete]
        public string ConsultarRucConReintento(string ruc, short codEmpresa)
        {
            Addlog("--Armando cuerpo de consulta");
            string body = " <soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ws=\"http://ws.efactura.isaltda.py/\"> <soapenv:Header/>     <soapenv:Body>         <ws:consultaRucRequest>                     <ws:ruc>" + ruc + "</ws:ruc>                      <ws:retornarRespuestaOriginal>true</ws:retornarRespuestaOriginal>         </ws:consultaRucRequest>     </soapenv:Body> </soapenv:Envelope>";
            Addlog("+Armado");

            Addlog("+Armado");


            Addlog("--Creando cliente y peticion para conectar con la Web Service");
            if (Url == "")
            {
                funcion.InsertarLogRuc("No existe el enlace en BD", 1, ruc);
                return "SIN_ENLACE";
            }
            RestSharp.RestClient client = new RestSharp.RestClient(Url); ;
            client.Timeout = Configuracion.tiempoespera;
            RestSharp.RestRequest request = new RestSharp.RestRequest(RestSharp.Method.POST);

            client.FollowRedirects = true;
            client.MaxRedirects = 1;

            request.AddHeader("Content-Type", "text/xml; charset=utf-8");
            request.AddParameter("text/xml; charset=utf-8", body, RestSharp.ParameterType.RequestBody);
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;


            Addlog("+Creado");

            Addlog("--Enviando peticion");
            RestSharp.IRestResponse response = client.Execute(request);

            Addlog("+Respuesta recibida, estado <<" + response.StatusCode.ToString() + ">>");

            System.Xml.XmlDocument responseXml = new System.Xml.XmlDocument();

            if (response.IsSuccessful)
            {
                Addlog("+La respuesta fue exitosa");

                Addlog("--Cargando XML");


                try
                {
                    responseXml.LoadXml(response.Content);
                }
                catch (Exception ex)
                {
                    Addlog("<<Error cargando el XML>>" + System.Environment.NewLine + "<" + ex.Message + "> ");
                    return "ERROR_CONSULTA";
                }


                Addlog("+XML de respuesta cargado correctamente");
                Addlog("-<Webservice Response Status = " + response.ResponseStatus.ToString() + ">-");

                if (funcion.ExistNode(responseXml, "ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + System.Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");
                    funcion.InsertarLogRuc(funcion.GetValue(responseXml, "ns2:mensajeError"), 1, ruc);
                    return "ERROR_CONSULTA";
                }
                else
                {
                    string Respuesta = funcion.GetValue(responseXml, "ns2:codigoRespuesta") ?? "";
                    string EstadoRuc = funcion.GetValue(responseXml, "ns2:descripcionEstadoRuc") ?? "";
                    // A missing razonSocial node gives empty text, so a returned name can itself
                    // be empty.
                    string RazonSocial = funcion.GetValue(responseXml, "ns2:razonSocial") ?? "";
                    // Example: NO_EXISTE returns NO_EXISTE, and EXISTE with ACTIVO returns the
                    // name. EXISTE with CANCELADO matches none of these branches and falls through
                    // to the empty string returned at the end of the method.
                    if (Respuesta.Equals("NO_EXISTE"))
                    {
                        return "NO_EXISTE";
                    }
                    else if (Respuesta.Equals("EXISTE") && EstadoRuc.Equals("ACTIVO"))
                    {
                        return RazonSocial;
                    }
                    else if (Respuesta.Equals("EXISTE") && EstadoRuc.Equals("SUSPENSION TEMPORAL"))
                    {
                        return RazonSocial;
                    }
                    else if (EstadoRuc.Equals("CANCELADO DEFINITIVO"))
                    {
                        return RazonSocial;
                    }


                }

            }
            else
            {
                try
                {
                    // Counts the failure before logging the status code together with the request
                    // body.
                    intentos = intentos + 1;
                    funcion.InsertarLogRuc(response.StatusCode.ToString() + System.Environment.NewLine + body, 1, ruc);
                    return "ERROR_CONSULTA";
                }
                catch (Exception ex)
                {
                    intentos = intentos + 1;
                    funcion.InsertarLogRuc(response.StatusCode.ToString() + System.Environment.NewLine + body, 1, ruc);
                    ConsultarRucConReintento(ruc, codEmpresa);
                    return "ERROR_CONSULTA";
                }
            }
            // Reached when the reply parses without a mensajeError node but matches none of the
            // state combinations above.
            return "";
        }

        #endregion
        /// <summary>
        /// Maps the reply to a state code: NO_EXISTE, ACTIVO, SUSPENSION_TEMPORAL,
        /// CANCELADO_DEFINITIVO, ERROR or CANCELADO. Other outcomes are SIN_ENLACE for an empty
        /// Url, Error en la Conexion for a mensajeError node, ERROR_CONSULTA for an unsuccessful
        /// HTTP response, and empty text for unparsable XML or an unmatched combination.
        /// </summary>
        [Obsolete]
        public string EstadoRuc(string ruc, short codEmpresa)
        {
            Addlog("--Armando cuerpo de consulta");
            string body = " <soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ws=\"http://ws.efactura.isaltda.py/\"> <soapenv:Header/>     <soapenv:Body>         <ws:consultaRucRequest>                     <ws:ruc>" + ruc + "</ws:ruc>                      <ws:retornarRespuestaOriginal>true</ws:retornarRespuestaOriginal>         </ws:consultaRucRequest>     </soapenv:Body> </soapenv:Envelope>";
            Addlog("+Armado");

            Addlog("+Armado");


            Addlog("--Creando cliente y peticion para conectar con la Web Service");
            if (Url == "")
            {
                funcion.InsertarLogRuc("No existe el enlace en BD", 1, ruc);
                return "SIN_ENLACE";
            }
            RestSharp.RestClient client = new RestSharp.RestClient(Url); ;
            client.Timeout = Configuracion.tiempoespera;
            RestSharp.RestRequest request = new RestSharp.RestRequest(RestSharp.Method.POST);

            client.FollowRedirects = true;
            client.MaxRedirects = 1;

            request.AddHeader("Content-Type", "text/xml; charset=utf-8");
            request.AddParameter("text/xml; charset=utf-8", body, RestSharp.ParameterType.RequestBody);
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;


            Addlog("+Creado");

            Addlog("--Enviando peticion");
            RestSharp.IRestResponse response = client.Execute(request);

            Addlog("+Respuesta recibida, estado <<" + response.StatusCode.ToString() + ">>");

            System.Xml.XmlDocument responseXml = new System.Xml.XmlDocument();

            if (response.IsSuccessful)
            {
                Addlog("+La respuesta fue exitosa");

                Addlog("--Cargando XML");


                try
                {
                    responseXml.LoadXml(response.Content);
                }
                catch (Exception ex)
                {
                    Addlog("<<Error cargando el XML>>" + System.Environment.NewLine + "<" + ex.Message + "> ");
                    return "";
                }

                // Both values are read before the mensajeError check; a missing node becomes empty
                // text.
                string Respuesta = funcion.GetValue(responseXml, "ns2:codigoRespuesta") ?? "";
                string EstadoRuc = funcion.GetValue(responseXml, "ns2:descripcionEstadoRuc") ?? "";


                if (funcion.ExistNode(responseXml, "ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + System.Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");
                    funcion.InsertarLogRuc(funcion.GetValue(responseXml, "ns2:mensajeError"), 1, ruc);
                    return "Error en la Conexion";
                }

                // Order settles overlaps. For example, codigoRespuesta ERROR with the description
                // CANCELADO DEFINITIVO returns CANCELADO_DEFINITIVO, because that test ignores the
                // code and comes before the ERROR test.
                if (Respuesta.Equals("NO EXISTE"))
                {
                    return "NO_EXISTE";
                }
                else if (Respuesta.Equals("EXISTE") && EstadoRuc.Equals("ACTIVO"))
                {
                    return "ACTIVO";
                }
                else if (Respuesta.Equals("EXISTE") && EstadoRuc.Equals("SUSPENSION TEMPORAL"))
                {
                    return "SUSPENSION_TEMPORAL";
                }
                else if (EstadoRuc.Equals("CANCELADO DEFINITIVO"))
                {
                    return "CANCELADO_DEFINITIVO";
                }
                else if (Respuesta.Equals("ERROR"))
                {
                    return "ERROR";
                }
                else if (EstadoRuc.Equals("CANCELADO"))
                {
                    return "CANCELADO";
                }



            }
            else
            {
                try
                {
                    string content = "";
                    try
                    {
                        // Reading Content is guarded on its own, so a failure there still lets the
                        // error message be logged, with empty content.
                        content = response.Content;
                    }
                    catch (Exception ex)
                    {
                        content = "";
                    }
                    funcion.InsertarLogRuc(response.ErrorMessage + System.Environment.NewLine + content, 1, ruc);
                    return "ERROR_CONSULTA";
                }

                catch (Exception ex)
                {


                    // Reached only if logging throws. It logs the status and body, then runs
                    // ConsultarRucConReintento once and ignores its result.
                    funcion.InsertarLogRuc(response.StatusCode.ToString() + System.Environment.NewLine + body, 1, ruc);
                    ConsultarRucConReintento(ruc, codEmpresa);
                    return "ERROR_CONSULTA";
                }
            }
            return "";
        }

        /// <summary>
        /// Returns a DatosRuc on every path instead of a string. On success the fields come
        /// straight from the reply nodes, and Conexion holds codigoRespuesta, so the caller decides
        /// what that code means. On failure only Conexion is set to a sentinel, and the other
        /// fields stay null, or empty in the no-connection object.
        /// </summary>
        public DatosRuc RetornoClienteDatos (string ruc, short codempresa)
        {
            DatosRuc RetornoDatos = new DatosRuc();
            Addlog("--Armando cuerpo de consulta");
            string body = " <soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ws=\"http://ws.efactura.isaltda.py/\"> <soapenv:Header/>     <soapenv:Body>         <ws:consultaRucRequest>                     <ws:ruc>" + ruc + "</ws:ruc>                      <ws:retornarRespuestaOriginal>true</ws:retornarRespuestaOriginal>         </ws:consultaRucRequest>     </soapenv:Body> </soapenv:Envelope>";
            Addlog("+Armado");

            Addlog("+Armado");


            Addlog("--Creando cliente y peticion para conectar con la Web Service");
            if (Url == "")
            {
                // Logged with 99, where the string-returning methods pass 1.
                funcion.InsertarLogRuc("No existe el enlace en BD", 99, ruc);
                RetornoDatos.Conexion = "NO_EXISTE_ENLACE";
                return RetornoDatos;
            }
            RestSharp.RestClient client = new RestSharp.RestClient(Url);
            client.Timeout = Configuracion.tiempoespera;
            RestSharp.RestRequest request = new RestSharp.RestRequest(RestSharp.Method.POST);

            client.FollowRedirects = true;
            client.MaxRedirects = 1;

            request.AddHeader("Content-Type", "text/xml; charset=utf-8");
            request.AddParameter("text/xml; charset=utf-8", body, RestSharp.ParameterType.RequestBody);
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;


            Addlog("+Creado");

            Addlog("--Enviando peticion");
            RestSharp.IRestResponse response = client.Execute(request);

            Addlog("+Respuesta recibida, estado <<" + response.StatusCode.ToString() + ">>");

            System.Xml.XmlDocument responseXml = new System.Xml.XmlDocument();

            if (response.IsSuccessful)
            {
                Addlog("+La respuesta fue exitosa");

                Addlog("--Cargando XML");


                try
                {
                    responseXml.LoadXml(response.Content);
                }
                catch (Exception ex)
                {
                    Addlog("<<Error cargando el XML>>" + System.Environment.NewLine + "<" + ex.Message + "> ");
                    RetornoDatos.Conexion = "ERROR";
                    return RetornoDatos;
                }


                if (funcion.ExistNode(responseXml, "ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + System.Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");
                    funcion.InsertarLogRuc(funcion.GetValue(responseXml, "ns2:mensajeError"), 99, ruc);
                    RetornoDatos.Conexion = "ERROR";
                    return RetornoDatos;
                }
                else
                {

                    // codigoRespuesta is not checked here; whatever the service sends, including
                    // NO_EXISTE or ERROR, is copied into Conexion.
                    RetornoDatos.Conexion = funcion.GetValue(responseXml, "ns2:codigoRespuesta") ?? "";
                    RetornoDatos.EstadoRucTxT = funcion.GetValue(responseXml, "ns2:descripcionEstadoRuc") ?? "";
                    // EstadoRuc receives the code node and EstadoRucTxT the description node.
                    RetornoDatos.EstadoRuc = funcion.GetValue(responseXml, "ns2:codigoEstadoRuc") ?? "";
                    RetornoDatos.RazonSocial = funcion.GetValue(responseXml, "ns2:razonSocial") ?? "";
                    RetornoDatos.Ruc = funcion.GetValue(responseXml, "ns2:ruc") ?? "";

                    return RetornoDatos;

                }

            }
            else
            {
                // Built before the try so that both the normal path and the catch return the same
                // object. Its Conexion is No_Existe_Conexion and its Ruc, RazonSocial and
                // EstadoRuc are empty.
                DatosRuc datosSinConexion = new DatosRuc("No_Existe_Conexion", "", "", "");

                try
                {
                    string content = "";
                    try
                    {
                        content = response.Content;
                    }
                    catch (Exception ex)
                    {
                        content = "";
                    }
                    funcion.InsertarLogRuc(response.ErrorMessage + System.Environment.NewLine + content, 99, ruc);
                    return datosSinConexion;
                }

                catch (Exception ex)
                {

                    // This fallback logs with 1 instead of 99 and repeats the query through
                    // ConsultarRucConReintento, discarding that result; the caller still gets
                    // datosSinConexion.
                    funcion.InsertarLogRuc(response.StatusCode.ToString() + System.Environment.NewLine + body, 1, ruc);
                    ConsultarRucConReintento(ruc, codempresa);
                    return datosSinConexion;
                }
            }
                        
        }

        #region Rescatar InfoNodos

        /// <summary>
        /// Returns the dCarQR value that funcion.NodoQR finds in the given document, or empty text
        /// when it yields null.
        /// </summary>
        public string Necesito(System.Xml.XmlDocument nodo1)
        {
            string dCarQR = funcion.NodoQR(nodo1, "dCarQR") ?? "";
            return dCarQR;
        }

        #endregion

        #region RecuperarNodos
        /// <summary>
        /// Turns the ns2:ok value into a single-quoted literal, doubling any embedded single
        /// quotes, or the bare word NULL when the node is missing; for example, O'K becomes 'O''K'.
        /// </summary>
        private string RecuperarOK(System.Xml.XmlDocument xml)
        {
            Addlog("--Recuperando...(ok)");
            string valor = funcion.GetValue(xml, "ns2:ok");
            return valor != null ? ("'" + valor.Replace("'", "''") + "'") : "NULL";
        }



        #endregion
        /// <summary>
        /// Writes each line both to the instance log and to the console, so the same messages
        /// appear in both places.
        /// </summary>
        private void Addlog(string linea)
        {
            this.log += linea + System.Environment.NewLine;
            System.Console.WriteLine(linea);
        }
    }
}
