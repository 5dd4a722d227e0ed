// Part of the MiFactura e-invoicing service stand-in (see Program.cs): the KuDE, a one-page PDF
// written by hand (Helvetica, WinAnsi text) that shows the document's main data and its CDC.
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace MiFactura;

/// <summary>
/// Builds a one-page PDF by hand from a received document's XML fields and its stored record, and
/// returns it as Base64. Lines whose data are all empty are dropped, and backslashes and
/// parentheses are escaped for PDF strings. The xref offsets come from character counts, which
/// equal byte offsets only because Latin-1 gives one byte per character. Characters outside Latin-1
/// become '?'.
/// </summary>
public static class Kude
{
    static readonly Dictionary<string, string> Tipos = new()
    {
        ["1"] = "Factura electrónica", ["4"] = "Autofactura electrónica", ["5"] = "Nota de crédito electrónica",
        ["6"] = "Nota de débito electrónica", ["7"] = "Nota de remisión electrónica"
    };

    /// <summary>Base64 of the PDF for a received DE.</summary>
    public static string Generar(XmlElement de, Documento d, string plantilla)
    {
        string V(string nombre) => Program.Texto(de, nombre);
        string tipo = V("dDesTiDE") != "" ? V("dDesTiDE") : Tipos.GetValueOrDefault(d.Tipo.TrimStart('0'), "Documento electrónico");
        // A line whose data are all missing is left out.
        string L(string texto, params string[] datos) => datos.Any(x => x != "") ? string.Format(texto, datos) : null;
        var lineas = new[]
        {
            "KuDE de " + tipo,
            "Número: " + d.Establecimiento + "-" + d.Punto + "-" + d.Numero + L("   Timbrado: {0}", d.Timbrado),
            L("Fecha de emisión: {0}", V("dFeEmiDE")),
            L("Emisor: {0}   RUC: {1}-{2}", V("dNomEmi"), V("dRucEm"), V("dDVEmi")),
            L("Receptor: {0}   {1}{2}", V("dNomRec"), V("dRucRec"), V("dNumIDRec")),
            L("Total: {0} {1}", V("dTotGralOpe"), V("cMoneOpe")),
            "CDC: " + Regex.Replace(d.Cdc, ".{4}(?!$)", "$0 "),
            "Estado: " + d.Estado + L("   Plantilla: {0}", plantilla)
        };
        var texto = new StringBuilder("BT /F1 14 Tf 50 790 Td 20 TL");
        foreach (var l in lineas.Where(l => l != null))
            texto.Append(" (").Append(l.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)")).Append(") Tj T* /F1 11 Tf");
        texto.Append(" ET");
        byte[] contenido = Encoding.Latin1.GetBytes(texto.ToString());

        string[] objetos =
        {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " + contenido.Length + " >>\nstream\n" + Encoding.Latin1.GetString(contenido) + "\nendstream"
        };
        var pdf = new StringBuilder("%PDF-1.4\n");
        var posiciones = new List<int>();
        for (int i = 0; i < objetos.Length; i++)
        {
            posiciones.Add(pdf.Length);
            pdf.Append(i + 1).Append(" 0 obj\n").Append(objetos[i]).Append("\nendobj\n");
        }
        int xref = pdf.Length;
        pdf.Append("xref\n0 ").Append(objetos.Length + 1).Append("\n0000000000 65535 f \n");
        foreach (int p in posiciones) pdf.Append(p.ToString("D10")).Append(" 00000 n \n");
        pdf.Append("trailer\n<< /Size ").Append(objetos.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
        return Convert.ToBase64String(Encoding.Latin1.GetBytes(pdf.ToString()));
    }
}
