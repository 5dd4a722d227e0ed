// Part of the MiFactura e-invoicing service stand-in (see Program.cs): checks each rDE it receives,
// signs it (enveloped XML signature, key and self-signed certificate made at start), makes its KuDE
// and keeps it under establishment, expedition point, number, type and stamp; in
// <data>/documentos.json when --data is given (a restart keeps them), otherwise in memory.
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Text.Json;
using System.Xml;

namespace MiFactura;

public class Documento
{
    public long Id { get; set; }
    public string Cdc { get; set; }
    public string Tipo { get; set; }
    public string Establecimiento { get; set; }
    public string Punto { get; set; }
    public string Numero { get; set; }
    public string Timbrado { get; set; }
    public string Estado { get; set; }
    public string EstadoAnulacion { get; set; }
    public string Motivo { get; set; }
    public string FechaProceso { get; set; }
    public string XmlFirmado { get; set; }
    public string Kude { get; set; }
}

public class Almacen
{
    readonly string archivo;
    readonly List<Documento> documentos = new();
    readonly X509Certificate2 certificado;

    public Almacen(string carpeta)
    {
        if (carpeta != null)
        {
            Directory.CreateDirectory(carpeta);
            archivo = Path.Combine(carpeta, "documentos.json");
            if (File.Exists(archivo)) documentos = JsonSerializer.Deserialize<List<Documento>>(File.ReadAllText(archivo));
        }
        var rsa = RSA.Create(2048);
        // Documents are signed with this self-signed certificate, made anew at each start, not
        // with the issuing taxpayer's certificate that SIFEN requires, so the signatures show only
        // the structure of a real one.
        certificado = new CertificateRequest("CN=MiFactura (stand-in)", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            .CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(5));
    }

    /// <summary>Checks, signs and keeps a document; a rule it breaks comes back as a Rechazo.</summary>
    public Documento Recibir(string rde, string plantilla)
    {
        var doc = new XmlDocument { PreserveWhitespace = true, XmlResolver = null };
        try { doc.LoadXml(rde); }
        catch (XmlException ex) { throw new Rechazo("XML del documento mal formado: " + ex.Message); }
        var de = doc.DocumentElement.ChildNodes.OfType<XmlElement>().FirstOrDefault(n => n.LocalName == "DE");
        string cdc = de?.GetAttribute("Id") ?? "";
        if (de == null || cdc == "") throw new Rechazo("El documento no contiene DE con atributo Id (CDC)");
        if (cdc.Length != 44 || !Program.EsNumero(cdc)) throw new Rechazo("CDC inválido, debe tener 44 dígitos: " + cdc);
        if (DigitoVerificador(cdc[..43]) != cdc[43] - '0') throw new Rechazo("Dígito verificador del CDC incorrecto: " + cdc);

        // SIFEN CDC layout: type 2, RUC 8, DV 1, establishment 3, point 3, number 7, ...
        string Campo(string nombre, int desde, int largo)
        {
            string valor = Program.Texto(de, nombre), enCdc = cdc.Substring(desde, largo);
            if (valor == "") return enCdc;
            if (!Program.EsNumero(valor) || Normal(valor) != Normal(enCdc))
                throw new Rechazo("El CDC no corresponde al documento (" + nombre + " = " + valor + ")");
            return valor;
        }
        var d = new Documento
        {
            Cdc = cdc, Tipo = Campo("iTiDE", 0, 2), Establecimiento = Campo("dEst", 11, 3), Punto = Campo("dPunExp", 14, 3),
            Numero = Campo("dNumDoc", 17, 7), Timbrado = Program.Texto(de, "dNumTim"),
            Estado = "APROBADO", EstadoAnulacion = "NO_ANULADO", FechaProceso = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")
        };
        string[] emisor = Program.Contribuyente(Campo("dRucEm", 2, 8));
        if (emisor != null && (emisor[4] != "ACTIVO" || emisor[5] != "S"))
            throw new Rechazo("El emisor RUC " + emisor[0] + " no está habilitado como facturador electrónico");

        lock (documentos)
        {
            var previo = documentos.LastOrDefault(x => x.Cdc == cdc)
                ?? Buscar(d.Establecimiento, d.Punto, d.Numero, d.Tipo, d.Timbrado);
            if (previo != null && previo.EstadoAnulacion == "ANULADO") throw new Rechazo("El documento fue anulado: " + previo.Cdc);
            if (previo != null && previo.Cdc != cdc)
                throw new Rechazo("Documento duplicado: el número " + d.Establecimiento + "-" + d.Punto + "-" + d.Numero + " ya fue aprobado con CDC " + previo.Cdc);
            d.Id = previo?.Id ?? documentos.Select(x => x.Id).DefaultIfEmpty(1000).Max() + 1;
            d.XmlFirmado = Convert.ToBase64String(Encoding.UTF8.GetBytes(Firmar(doc, de)));
            d.Kude = Kude.Generar(de, d, plantilla);
            documentos.Remove(previo);
            documentos.Add(d);
            Guardar();
        }
        return d;
    }

    /// <summary>Finds a kept document; numbers compare without leading zeros, an empty stamp matches any.</summary>
    public Documento Buscar(string establecimiento, string punto, string numero, string tipo, string timbrado)
    {
        lock (documentos)
            return documentos.LastOrDefault(x => Normal(x.Establecimiento) == Normal(establecimiento) && Normal(x.Punto) == Normal(punto)
                && Normal(x.Numero) == Normal(numero) && Normal(x.Tipo) == Normal(tipo)
                && (x.Timbrado == "" || timbrado == "" || Normal(x.Timbrado) == Normal(timbrado)));
    }

    public Documento PorCdc(string cdc)
    {
        lock (documentos) return documentos.LastOrDefault(x => x.Cdc == cdc);
    }

    public Documento Anular(string cdc, string motivo)
    {
        lock (documentos)
        {
            var d = PorCdc(cdc) ?? throw new Rechazo("CDC inexistente: " + cdc);
            if (d.EstadoAnulacion == "ANULADO") throw new Rechazo("El documento ya fue anulado: " + cdc);
            if (motivo == "") throw new Rechazo("El motivo de anulación es obligatorio");
            d.Estado = "CANCELADO";
            d.EstadoAnulacion = "ANULADO";
            d.Motivo = motivo;
            Guardar();
            return d;
        }
    }

    void Guardar()
    {
        if (archivo == null) return;
        File.WriteAllText(archivo + ".tmp", JsonSerializer.Serialize(documentos));
        File.Move(archivo + ".tmp", archivo, true);
    }

    /// <summary>Enveloped signature over DE (reference #CDC), placed right after DE as SIFEN does.</summary>
    string Firmar(XmlDocument doc, XmlElement de)
    {
        foreach (var previa in doc.DocumentElement.ChildNodes.OfType<XmlElement>().Where(n => n.LocalName == "Signature").ToList())
            doc.DocumentElement.RemoveChild(previa);
        var firma = new FirmaDE(doc) { SigningKey = certificado.GetRSAPrivateKey() };
        firma.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
        firma.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url;
        var referencia = new Reference("#" + de.GetAttribute("Id")) { DigestMethod = SignedXml.XmlDsigSHA256Url };
        referencia.AddTransform(new XmlDsigEnvelopedSignatureTransform());
        referencia.AddTransform(new XmlDsigExcC14NTransform());
        firma.AddReference(referencia);
        firma.KeyInfo.AddClause(new KeyInfoX509Data(certificado));
        firma.ComputeSignature();
        doc.DocumentElement.InsertAfter(doc.ImportNode(firma.GetXml(), true), de);
        return doc.DocumentElement.OuterXml;
    }

    /// <summary>SIFEN module-11 check digit (weights 2..11 from the right).</summary>
    static int DigitoVerificador(string numero)
    {
        int total = 0, peso = 2;
        for (int i = numero.Length - 1; i >= 0; i--)
        {
            total += (numero[i] - '0') * peso;
            peso = peso == 11 ? 2 : peso + 1;
        }
        int resto = total % 11;
        return resto > 1 ? 11 - resto : 0;
    }

    static string Normal(string s)
    {
        string t = (s ?? "").Trim().TrimStart('0');
        return t == "" ? "0" : t;
    }
}

/// <summary>A CDC starts with a digit, so it is no XML ID that SignedXml would look up itself.</summary>
class FirmaDE : SignedXml
{
    public FirmaDE(XmlDocument doc) : base(doc) { }

    public override XmlElement GetIdElement(XmlDocument document, string idValue) =>
        document.SelectSingleNode("//*[@Id='" + idValue + "']") as XmlElement;
}
