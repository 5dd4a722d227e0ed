/*
 * Sends documents to a SOAP web service through RestSharp: Anular cancels one by its CDC, and
 * ProcesarLotePorFactura submits the stored XML of a movement and writes the returned signed XML,
 * KuDE, ID and ok value back through the Funcion helper. Both build an envelope, POST it with TLS
 * 1.2, load the reply as XML, treat an ns2:mensajeError node as failure, and record failures with
 * InsertarLog against the movement code and type. The RecuperarNodos helpers each read one ns2:
 * node, and all but RecuperarOK2 quote the value as a literal.
 */
using System;
using System.Threading.Tasks;
using MineNex;

namespace MiFacturaServices
{
    /// <summary>
    /// Anular posts to the Url property, while ProcesarLotePorFactura posts to its FAC_URL
    /// argument.
    /// </summary>
    public class Ws
    {
        public Ws(string url)
        {
            this.Url = url;
        }

        public string Url { get; set; }

        int intentos = 1;
        private string log = "";
        Funcion funcion = new Funcion();
		global::Funcion.Sistema sistema = new global::Funcion.Sistema();
        /// <summary>
        /// Supplies the movement XML and extracts, saves and sends the CDC in
        /// ProcesarLotePorFactura.
        /// </summary>
        Ventas mineNex = new Ventas();

        int maxIntentos = 1;

        #region AnularDocumento


        /// <summary>
        /// Returns false on unparsable XML, on a mensajeError node or on an unsuccessful HTTP
        /// response. Otherwise the result is whatever funcion.Mensaje returns for the raw ns2:ok
        /// value.
        /// </summary>
        public bool Anular(long codigo, string cdc, string motivo, short codEmpresa, short codtipomov )
        {

            Addlog("-----Metodo Anular / CodMovimiento = " + codigo + "-----");
            Addlog("--Armando cuerpo de consulta");

            // motivo is escaped with SecurityElement.Escape, so characters such as < and & become
            // XML entities; the cdc is inserted as given.
            string body = " <soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" > <soapenv:Header/>     <soapenv:Body>         <anularRequest xmlns=\"http://ws.efactura.isaltda.py/\">                     <cdc>" + cdc + "</cdc>                     <motivo>" + System.Security.SecurityElement.Escape(motivo) + "</motivo>         </anularRequest>     </soapenv:Body> </soapenv:Envelope>";
            Addlog("+Armado");

            Addlog("+Armado");


            Addlog("--Creando cliente y peticion para conectar con la Web Service");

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
                    return false;
                }


                Addlog("+XML de respuesta cargado correctamente");
                Addlog("-<Webservice Response Status = " + response.ResponseStatus.ToString() + ">-");

                if (funcion.ExistNode(responseXml, "ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + System.Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");

                    // The appended 1, like the 2 and 3 suffixes below, tells the three failure
                    // paths apart in the stored log.
                    funcion.InsertarLog(funcion.GetValue(responseXml, "ns2:mensajeError") + "1", codigo , codtipomov);
                    return false;
                }
                else
                {

                    Addlog("--Consulta Finalizada");
                    // RecuperarOK2 passes the ok text without quotes, or the word NULL when the
                    // node is missing.
                    return funcion.Mensaje(RecuperarOK2(responseXml), codigo , codtipomov);
                    
                }
            }
            else
            {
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

                    funcion.InsertarLog(response.ErrorMessage + System.Environment.NewLine + content + " 2", codigo , codtipomov);
                    return false;
                }
                catch (Exception ex)
                {
                    // Reached only if logging the first failure throws; it logs the status and the
                    // request body instead.
                    funcion.InsertarLog(response.StatusCode.ToString() + System.Environment.NewLine + body + " 3", codigo , codtipomov);
                    return false;
                }
            }

        }
        #endregion

        #region ProcesarLotePorFactura

        /// <summary>
        /// Declared async but awaits nothing, so it runs to completion on the caller's thread and
        /// hands back an already finished task. Returns true only after the KuDE data is stored and
        /// the CDC is saved and sent.
        /// </summary>
        public async Task<bool> ProcesarLotePorFactura(long codigo, string Formato_kuDE, short codEmpresa, short codtipomov, string FAC_URL)
        {
            string rde = mineNex.TraerXMLmovimiento(codtipomov, codigo);
            // A result of 0 from TraerXMLmovimiento stops the method with false before any request
            // is built.
            if (rde.Equals("0"))
            {
                Addlog("Venta no enviada");
                return false;
            }
            Addlog("-----Metodo ProcesarLotePorFactura / CodMovimiento = " + codigo + "-----");
            Addlog("--Armando cuerpo de consulta");
            // The rde XML is inserted as is inside procesarDocumento. The parameters ask for the
            // KuDE and the signed XML back, use Formato_kuDE as the template, and turn off forced
            // re-entry and calculation checks.
            string body = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" > <soapenv:Header/>     <soapenv:Body>         <procesarLotePorFacturaRequest xmlns=\"http://ws.efactura.isaltda.py/\">             <procesarDocumento>" + rde + " \t\t\t\t<parametrosProcesamiento>                     <retornarKuDE>true</retornarKuDE>                     <retornarXmlFirmado>true</retornarXmlFirmado>                     <templateKuDE>" +Formato_kuDE+ "</templateKuDE>                     <forzarReingreso>false</forzarReingreso>                     <notificarMail>true</notificarMail>                     <validarCalculos>false</validarCalculos>                 </parametrosProcesamiento>             </procesarDocumento>         </procesarLotePorFacturaRequest>     </soapenv:Body> </soapenv:Envelope>";
            Addlog("+Armado");


            Addlog("--Creando cliente y peticion para conectar con la Web Service");
            RestSharp.RestClient client = new RestSharp.RestClient(FAC_URL);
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
                    return false;
                }


                Addlog("+XML de respuesta cargado correctamente");
                Addlog("-<Webservice Response Status = " + response.ResponseStatus.ToString() + ">-");

                if (funcion.ExistNode(responseXml, "ns2:mensajeError"))
                {
                    Addlog("-Error en validaciones de la web service " + System.Environment.NewLine + "<" + funcion.GetValue(responseXml, "ns2:mensajeError") + ">");

                        funcion.InsertarLog(funcion.GetValue(responseXml, "ns2:mensajeError"), codigo , codtipomov);
                    
                    return false;
                }
                else
                {
                    Addlog("--Recuperando XML Firmado");
                    string XmlFirmado = RecuperarXMLFirmado(responseXml);
                    Addlog("+Recuperado");

                    // RecuperarXMLFirmado returns NULL only when the xmlFirmado node is missing;
                    // the whole reply is then logged.
                    if (XmlFirmado.Equals("NULL"))
                    {
                        Addlog("-Respuesta Inválida");
                        funcion.InsertarLog(response.Content, codigo , codtipomov);
                        return false;
                    }
                    // ExtraerCDC receives the trimmed, quoted literal made by ComoLiteral, not the
                    // raw node text.
                    string cdc = mineNex.ExtraerCDC(XmlFirmado.Trim());
                    Addlog("--Insertando KuDe, CDC, ID y XmlFirmado en la cabecera");
                    // Each value passes through ComoLiteral, so a missing KuDE, ID or ok arrives
                    // as NULL, while the signed XML is already known to be present. The record is
                    // written before the CDC is saved and the receipt is sent.
                    funcion.InsertarKuDE(RecuperarKude(responseXml), XmlFirmado, RecuperarID(responseXml), RecuperarOK(responseXml), codigo , codtipomov);
                    Addlog("+Insertado");
                    mineNex.guardarCDCInsitu(codigo, codEmpresa,sistema.AppPath (false) , codtipomov, cdc);
                    mineNex.EnviarComprobanteElectronico(codigo, sistema.AppPath(false), 1,  codtipomov);



                }
             return true;
            }
            else
            {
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
                    funcion.InsertarLog(response.ErrorMessage + System.Environment.NewLine + content, codigo , codtipomov);
                    return false;
                }
                catch (Exception ex)
                {
                    funcion.InsertarLog(response.StatusCode.ToString() + System.Environment.NewLine + body, codigo , codtipomov);
                    return false;
                }
            }

        }

        #endregion

        #region RecuperarNodos
        private string RecuperarKude(System.Xml.XmlDocument xml)
        {
            Addlog("--Recuperando...(kuDE)");
            return ComoLiteral(funcion.GetValue(xml, "ns2:kuDE"));
        }

        private string RecuperarXMLFirmado(System.Xml.XmlDocument xml)
        {
            Addlog("--Recuperando...");
            return ComoLiteral(funcion.GetValue(xml, "ns2:xmlFirmado"));
        }

        private string RecuperarID(System.Xml.XmlDocument xml)
        {
            Addlog("--Recuperando...(ID)");
            return ComoLiteral(funcion.GetValue(xml, "ns2:id"));
        }
        private string RecuperarOK(System.Xml.XmlDocument xml)
        {
            Addlog("--Recuperando...(ok)");
            return ComoLiteral(funcion.GetValue(xml, "ns2:ok"));
        }
        /// <summary>
        /// Example: abc becomes 'abc', it's becomes 'it''s', and null becomes the unquoted word
        /// NULL, which callers compare against to detect a missing node.
        /// </summary>
        private static string ComoLiteral(string valor)
        {
            return valor != null ? ("'" + valor.Replace("'", "''") + "'") : "NULL";
        }
        /// <summary>
        /// Unlike RecuperarOK, returns the raw text without quotes; a missing node still yields
        /// NULL.
        /// </summary>
        private string RecuperarOK2(System.Xml.XmlDocument xml)
        {
            Addlog("--Recuperando...(ok)");
            return funcion.GetValue(xml, "ns2:ok") ?? "NULL";
        }
        #endregion

        /// <summary>
        /// Writes each line both to the instance log and to the console.
        /// </summary>
        private void Addlog(string linea)
        {
            this.log += linea + System.Environment.NewLine;
            System.Console.WriteLine(linea);
        }
    }


}
