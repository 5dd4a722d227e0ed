// Stand-in for the MiFactura e-invoicing web service (SOAP 1.1 over HTTP, namespace
// http://ws.efactura.isaltda.py/) that MiFacturaServices (Ws, ReEnvio_ReConsulta, RucConsulta)
// calls with RestSharp. Answers are SOAP envelopes with ns2: elements, computed from the documents it
// has been sent (kept by Almacen) and from contribuyentes.csv for RUC queries. Any path is accepted.
// Start: dotnet run --project stubs/MiFactura -- --port 18080 [--data folder]
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace MiFactura;

public static class Program
{
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly XNamespace Ns = "http://ws.efactura.isaltda.py/";
    static Almacen almacen;

    public static void Main(string[] args)
    {
        string puerto = Opcion(args, "--port") ?? "18080";
        almacen = new Almacen(Opcion(args, "--data"));
        var escucha = new HttpListener();
        escucha.Prefixes.Add("http://127.0.0.1:" + puerto + "/");
        escucha.Start();
        Console.WriteLine("MiFactura escuchando en http://127.0.0.1:" + puerto + "/");
        while (true)
        {
            var ctx = escucha.GetContext();
            string pedido;
            using (var lector = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) pedido = lector.ReadToEnd();
            byte[] salida = Encoding.UTF8.GetBytes(Atender(pedido));
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = salida.Length;
            ctx.Response.OutputStream.Write(salida, 0, salida.Length);
            ctx.Response.Close();
        }
    }

    static string Opcion(string[] args, string nombre)
    {
        int i = Array.IndexOf(args, nombre);
        return i >= 0 && i + 1 < args.Length ? args[i + 1] : null;
    }

    /// <summary>Answers one SOAP request. Business errors come back with HTTP 200 and ns2:mensajeError.</summary>
    static string Atender(string pedido)
    {
        string operacion = Regex.Match(pedido, @"(\w+)Request\b").Groups[1].Value;
        if (operacion == "") operacion = "error";
        try
        {
            // A document stored with its own declaration would sit inside the envelope: drop it.
            string limpio = Regex.Replace(pedido.TrimStart(), @"(?<=.)<\?xml[^>]*\?>", "", RegexOptions.Singleline);
            var doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(limpio);
            var cuerpo = doc.GetElementsByTagName("Body", Soap.NamespaceName).Item(0)?.FirstChild;
            while (cuerpo != null && cuerpo.NodeType != XmlNodeType.Element) cuerpo = cuerpo.NextSibling;
            if (cuerpo == null) throw new Rechazo("El mensaje no contiene un cuerpo SOAP");
            operacion = cuerpo.LocalName.Replace("Request", "");
            object[] contenido = cuerpo.LocalName switch
            {
                "procesarLotePorFacturaRequest" => ProcesarLote(limpio, cuerpo),
                "consultaRequest" => Consulta(cuerpo),
                "consultaPorCDCRequest" => ConsultaPorCdc(cuerpo),
                "anularRequest" => Anular(cuerpo),
                "consultaRucRequest" => ConsultaRuc(cuerpo),
                _ => throw new Rechazo("Operación desconocida: " + cuerpo.LocalName)
            };
            return Respuesta(operacion, contenido);
        }
        catch (Exception ex)
        {
            if (ex is not Rechazo && ex is not XmlException) Console.WriteLine(ex);
            return Respuesta(operacion, E("ok", "false"), E("mensajeError", ex.Message));
        }
    }

    static object[] ProcesarLote(string pedido, XmlNode cuerpo)
    {
        // The rDE is taken from the text as sent, so it keeps its own namespace and layout.
        int desde = pedido.IndexOf("<rDE", StringComparison.Ordinal);
        int hasta = pedido.LastIndexOf("</rDE>", StringComparison.Ordinal);
        if (desde < 0 || hasta < desde) throw new Rechazo("El documento no contiene el elemento rDE");
        var param = Hijo(cuerpo, "parametrosProcesamiento");
        var d = almacen.Recibir(pedido.Substring(desde, hasta + 6 - desde), Texto(param, "templateKuDE"));
        return new object[] { E("ok", "true"), E("id", d.Id.ToString()), E("cdc", d.Cdc), E("estado", d.Estado),
            Texto(param, "retornarXmlFirmado") == "false" ? null : E("xmlFirmado", d.XmlFirmado),
            Texto(param, "retornarKuDE") == "false" ? null : E("kuDE", d.Kude) };
    }

    static object[] Consulta(XmlNode cuerpo)
    {
        string numero = Texto(cuerpo, "numero"), tipo = Texto(cuerpo, "tipo");
        if (!EsNumero(numero) || !EsNumero(tipo)) throw new Rechazo("Número y tipo de documento son obligatorios");
        var d = almacen.Buscar(Texto(cuerpo, "establecimiento"), Texto(cuerpo, "puntoExpedicion"), numero, tipo, Texto(cuerpo, "timbrado"));
        if (d == null) return new object[] { E("cantidadResultados", "0") };
        return new object[] { E("cantidadResultados", "1"), new XElement(Ns + "resultados",
            E("id", d.Id.ToString()), E("cdc", d.Cdc), E("estado", d.Estado), E("estadoAnulacion", d.EstadoAnulacion),
            Texto(cuerpo, "retornarXmlFirmado") == "true" ? E("xmlFirmado", d.XmlFirmado) : null,
            Texto(cuerpo, "retornarKuDE") == "true" ? E("kuDE", d.Kude) : null) };
    }

    static object[] ConsultaPorCdc(XmlNode cuerpo)
    {
        var d = almacen.PorCdc(Texto(cuerpo, "cdc"));
        if (d == null) return new object[] { E("mensajeRespuesta", "CDC inexistente") };
        // The original answer of the tax authority (SIFEN namespace, ns2: prefix), as escaped XML text.
        XNamespace sifen = "http://ekuatia.set.gov.py/sifen/xsd";
        var original = new XElement(sifen + "rEnviConsDeResponse", new XAttribute(XNamespace.Xmlns + "ns2", sifen),
            new XElement(sifen + "dFecProc", d.FechaProceso), new XElement(sifen + "dCodRes", "0422"),
            new XElement(sifen + "dMsgRes", "CDC encontrado"), new XElement(sifen + "dProtAut", d.Id), new XElement(sifen + "dEstRes", d.Estado));
        return new object[] { E("mensajeRespuesta", "CDC encontrado"), E("cdc", d.Cdc),
            Texto(cuerpo, "retornarRespuestaOriginal") == "true" ? E("respuestaOriginal", original.ToString(SaveOptions.DisableFormatting)) : null };
    }

    static object[] Anular(XmlNode cuerpo)
    {
        var d = almacen.Anular(Texto(cuerpo, "cdc"), Texto(cuerpo, "motivo"));
        return new object[] { E("ok", "true"), E("id", d.Id.ToString()), E("cdc", d.Cdc), E("estado", d.Estado) };
    }

    static object[] ConsultaRuc(XmlNode cuerpo)
    {
        string ruc = Texto(cuerpo, "ruc").Split('-')[0].Trim();
        if (!EsNumero(ruc) || ruc.Length > 8) throw new Rechazo("RUC inválido: " + ruc);
        string[] c = Contribuyente(ruc);
        var resultado = c == null
            ? new XElement(Ns + "resultadoRuc", E("codigoRespuesta", "NO_EXISTE"), E("ruc", ruc))
            : new XElement(Ns + "resultadoRuc", E("codigoRespuesta", "EXISTE"), E("ruc", c[0]), E("dv", c[1]),
                E("razonSocial", c[2]), E("codigoEstadoRuc", c[3]), E("descripcionEstadoRuc", c[4]), E("facturadorElectronico", c[5]));
        return new object[] { resultado };
    }

    /// <summary>Looks a taxpayer up in contribuyentes.csv: null, or {ruc, dv, name, state code, state, e-invoicer}.</summary>
    internal static string[] Contribuyente(string ruc) =>
        File.ReadLines(Path.Combine(AppContext.BaseDirectory, "contribuyentes.csv")).Skip(1)
            .Select(l => l.Split(';')).FirstOrDefault(f => f[0] == ruc.TrimStart('0'));

    static string Respuesta(string operacion, params object[] contenido) =>
        new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "SOAP-ENV", Soap), new XElement(Soap + "Header"),
            new XElement(Soap + "Body", new XElement(Ns + (operacion + "Response"), new XAttribute(XNamespace.Xmlns + "ns2", Ns), contenido)))
        .ToString(SaveOptions.DisableFormatting);

    /// <summary>An ns2: element, or nothing for an empty value (MiFacturaServices reads each element's first text node).</summary>
    static XElement E(string nombre, string valor) => string.IsNullOrEmpty(valor) ? null : new XElement(Ns + nombre, valor);

    static XmlNode Hijo(XmlNode nodo, string nombre) =>
        nodo?.SelectSingleNode(".//*[local-name()='" + nombre + "']");

    internal static string Texto(XmlNode nodo, string nombre) => Hijo(nodo, nombre)?.InnerText.Trim() ?? "";

    internal static bool EsNumero(string s) => s != "" && s.All(char.IsAsciiDigit);
}

/// <summary>A request the service refuses; its message goes back as ns2:mensajeError.</summary>
public class Rechazo : Exception
{
    public Rechazo(string mensaje) : base(mensaje) { }
}
