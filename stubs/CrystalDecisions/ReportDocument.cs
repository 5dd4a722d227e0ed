// Stands in for Crystal Reports (CrystalDecisions.CrystalReports.Engine / CrystalDecisions.Shared), which
// cannot be had: only what FirmaDigital calls. ExportToDisk(PortableDocFormat, path) writes a small,
// valid one-page PDF (hand-written, standard Helvetica font) in place of the rendered report.
using System;
using System.IO;
using System.Text;

namespace CrystalDecisions.Shared
{
    public enum ExportFormatType
    {
        PortableDocFormat = 5
    }
}

namespace CrystalDecisions.CrystalReports.Engine
{
    using CrystalDecisions.Shared;

    public class ReportDocument
    {
        /// <summary>
        /// formatType is ignored in this stub, so every call writes the same kind of one-page PDF,
        /// whereas Crystal Reports exports in whichever format is asked for.
        /// </summary>
        public void ExportToDisk(ExportFormatType formatType, string fileName)
        {
            string texto = Path.GetFileNameWithoutExtension(fileName).Replace("\\", "").Replace("(", "").Replace(")", "");
            string contenido = "BT /F1 14 Tf 72 770 Td (" + texto + ") Tj ET";
            string[] objetos =
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 5 0 R >> >> /Contents 4 0 R >>",
                "<< /Length " + contenido.Length + " >>\nstream\n" + contenido + "\nendstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"
            };

            var pdf = new StringBuilder("%PDF-1.4\n");
            var posiciones = new int[objetos.Length];
            for (int i = 0; i < objetos.Length; i++)
            {
                posiciones[i] = pdf.Length;
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objetos[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append("xref\n0 ").Append(objetos.Length + 1).Append("\n0000000000 65535 f \n");
            foreach (int p in posiciones) pdf.Append(p.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size ").Append(objetos.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");

            File.WriteAllBytes(fileName, Encoding.ASCII.GetBytes(pdf.ToString()));
        }
    }
}
