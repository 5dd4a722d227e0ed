// Stands in for QrCode.Net (Gma.QrCodeNet.Encoding, .Encoding.Windows.Render), which is not served.
// Only what MiFacturaServices' Funcion.getQR uses: the code itself is made by QRCoder; the renderer paints its modules.
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using QRCoder;

namespace Gma.QrCodeNet.Encoding
{
    /// <summary>
    /// Only H is defined in this stub; QrCode.Net's ErrorCorrectionLevel also has L, M and Q.
    /// </summary>
    public enum ErrorCorrectionLevel { H }

    public class QrEncoder
    {
        private readonly ErrorCorrectionLevel nivel;

        public QrEncoder(ErrorCorrectionLevel errorCorrectionLevel)
        {
            nivel = errorCorrectionLevel;
        }

        public QrCode Encode(string content)
        {
            QRCodeGenerator.ECCLevel ecc = (QRCodeGenerator.ECCLevel)System.Enum.Parse(typeof(QRCodeGenerator.ECCLevel), nivel.ToString());
            return new QrCode(new BitMatrix(new QRCodeGenerator().CreateQrCode(content, ecc)));
        }
    }

    public class QrCode
    {
        internal QrCode(BitMatrix matrix)
        {
            Matrix = matrix;
        }

        public BitMatrix Matrix { get; }
    }

    /// <summary>Modulos del codigo, sin la zona blanca de 4 modulos que QRCoder agrega.</summary>
    public class BitMatrix
    {
        private const int ZonaQRCoder = 4;
        private readonly QRCodeData datos;

        internal BitMatrix(QRCodeData datos)
        {
            this.datos = datos;
        }

        internal int Width => datos.ModuleMatrix.Count - 2 * ZonaQRCoder;

        internal bool this[int i, int j] => datos.ModuleMatrix[j + ZonaQRCoder][i + ZonaQRCoder];
    }
}

namespace Gma.QrCodeNet.Encoding.Windows.Render
{
    /// <summary>
    /// Only Two is defined here; QrCode.Net's QuietZoneModules also offers Zero and Four.
    /// </summary>
    public enum QuietZoneModules { Two = 2 }

    public class FixedModuleSize
    {
        public FixedModuleSize(int moduleSize, QuietZoneModules quietZoneModules)
        {
            ModuleSize = moduleSize;
            QuietZoneModules = quietZoneModules;
        }

        public int ModuleSize { get; }
        public QuietZoneModules QuietZoneModules { get; }
    }

    public class GraphicsRenderer
    {
        private readonly FixedModuleSize tamano;
        private readonly Brush oscuro;
        private readonly Brush claro;

        public GraphicsRenderer(FixedModuleSize iSizeCalculation, Brush darkBrush, Brush lightBrush)
        {
            tamano = iSizeCalculation;
            oscuro = darkBrush;
            claro = lightBrush;
        }

        public void WriteToStream(BitMatrix matrix, ImageFormat imageFormat, Stream stream)
        {
            int modulo = tamano.ModuleSize;
            int zona = (int)tamano.QuietZoneModules;
            int lado = (matrix.Width + 2 * zona) * modulo;
            using (Bitmap bmp = new Bitmap(lado, lado))
            {
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    g.FillRectangle(claro, 0, 0, lado, lado);
                    for (int i = 0; i < matrix.Width; i++)
                        for (int j = 0; j < matrix.Width; j++)
                            if (matrix[i, j])
                                g.FillRectangle(oscuro, (i + zona) * modulo, (j + zona) * modulo, modulo, modulo);
                }
                bmp.Save(stream, imageFormat);
            }
        }
    }
}
