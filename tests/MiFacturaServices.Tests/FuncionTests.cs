/*
 * Tests Funcion's static QR helpers and its XML and flag readers, using no database or service.
 * Each QR image is decoded back with ZXing and compared with the text it was made from, so a test
 * fails when the image cannot be read, not only when its size is wrong.
 */
using System.Drawing;
using System.Xml;
using Xunit;
using ZXing;
using ZXing.Common;

namespace MiFacturaServices.Tests
{
    /// <summary>Funcion: QR images for the KuDE, reading answer nodes, reading the ok flag.</summary>
    public class FuncionTests
    {
        // 100 characters: near the most that getQR2's 120 pixels still hold readable (118 no longer are).
        private const string Enlace = "https://ekuatia.set.gov.py/consultas/qr?nVersion=150&Id=01800000013001001000012312024121510000000018";

        /// <summary>
        /// Returns null when nothing decodes, so a failed read shows up as an Assert.Equal
        /// mismatch, not an exception. The cast throws if the image is not a Bitmap.
        /// </summary>
        private static string Leer(Image imagen)
        {
            // TryHarder with only the QR format keeps the decoder from settling on another barcode
            // type.
            var lector = new BarcodeReader { Options = new DecodingOptions { TryHarder = true, PossibleFormats = new[] { BarcodeFormat.QR_CODE } } };
            return lector.Decode((Bitmap)imagen)?.Text;
        }

        // getQR paints 250 pixels a module, so a short link keeps its image near 7000 pixels a side.
        private const string Corto = "https://e.py/qr";

        [Fact]
        public void GetQR_ConElRenderizadorQrCodeNet_DevuelveElEnlace()
        {
            Assert.Equal(Corto, Leer(Funcion.getQR(Corto)));
        }

        [Fact]
        public void GetQR2_DevuelveUnQrDe120QueLeeElEnlace()
        {
            Image qr = Funcion.getQR2(Enlace);
            // The size is fixed at 120 by 120 for a 100-character link.
            Assert.Equal(new Size(120, 120), qr.Size);
            Assert.Equal(Enlace, Leer(qr));
        }

        [Fact]
        public void GetQR4_DevuelveSuPropioQrDe150()
        {
            Image qr = Funcion.getQR4(Enlace);
            Assert.Equal(new Size(150, 150), qr.Size);
            Assert.Equal(Enlace, Leer(qr));
            // A second, different text also decodes to itself, so getQR4 encodes its argument
            // rather than a fixed image.
            Assert.Equal("otro enlace", Leer(Funcion.getQR4("otro enlace")));
        }

        [Fact]
        public void ResizeImage_CambiaElTamanoConservaLaResolucionYElCodigo()
        {
            Image original = Funcion.getQR(Corto);
            // Shrinks the large getQR image to 300 pixels.
            Bitmap chica = Funcion.ResizeImage(original, 300, 300);
            Assert.Equal(new Size(300, 300), chica.Size);
            // The DPI is kept, and the next line shows the code still reads after scaling.
            Assert.Equal(original.HorizontalResolution, chica.HorizontalResolution);
            Assert.Equal(Corto, Leer(chica));
        }

        [Fact]
        public void GetValue_ExistNode_NodoQR_LeenLosNodosDeLaRespuesta()
        {
            var doc = new XmlDocument();
            doc.LoadXml("<S:Envelope xmlns:S='http://schemas.xmlsoap.org/soap/envelope/'><S:Body><ns2:r xmlns:ns2='http://ws.efactura.isaltda.py/'>" +
                "<ns2:ok>true</ns2:ok><ns2:id>1001</ns2:id><ns2:vacio/></ns2:r></S:Body></S:Envelope>");
            var f = new Funcion();
            // The XmlDocument overloads find nodes by their prefixed name, as in ns2:ok.
            Assert.Equal("true", f.GetValue(doc, "ns2:ok"));
            Assert.Equal("1001", f.NodoQR(doc, "ns2:id"));
            // A missing node gives null, not an empty string.
            Assert.Null(f.GetValue(doc, "ns2:mensajeError"));
            Assert.Null(f.NodoQR(doc, "dCarQR"));
            Assert.True(f.ExistNode(doc, "ns2:id"));
            Assert.False(f.ExistNode(doc, "ns2:mensajeError"));

            // The XmlNode overloads take an XPath.
            var nodo = new XmlDocument();
            // Escape turns the & in Enlace into an entity so that LoadXml accepts it.
            nodo.LoadXml("<rDE><gCamFuFD><dCarQR>" + System.Security.SecurityElement.Escape(Enlace) + "</dCarQR></gCamFuFD></rDE>");
            Assert.Equal(Enlace, f.GetValue(nodo.DocumentElement, "gCamFuFD/dCarQR"));
            Assert.Null(f.GetValue(nodo.DocumentElement, "gCamFuFD/dFecProc"));
            Assert.True(f.ExistNode(nodo.DocumentElement, "gCamFuFD"));
            // The XPath is relative to rDE and dCarQR is a grandchild, so a bare "dCarQR" finds
            // nothing.
            Assert.False(f.ExistNode(nodo.DocumentElement, "dCarQR"));
        }

        [Fact]
        public void Mensaje_IsRucOk_Estado_SoloTrueEsAceptado()
        {
            var f = new Funcion();
            Assert.True(f.Mensaje("true", 1, 2));
            Assert.False(f.Mensaje("false", 1, 2));
            Assert.False(f.Mensaje("NULL", 1, 2));
            Assert.True(f.IsRucOk("true", 1, "80000001-3"));
            // Only the exact lowercase "true" is accepted. "TRUE" and "NULL" give false.
            Assert.False(f.IsRucOk("TRUE", 1, "80000001-3"));
            Assert.True(f.Estado("true", "1"));
            Assert.False(f.Estado("", "1"));
        }
    }
}
