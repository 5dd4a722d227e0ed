/*
 * Records the results of electronic invoicing for a movement and supplies helpers for reading XML
 * replies and drawing QR codes. InsertarKuDE writes the KuDE, signed XML, electronic ID and ok
 * flag onto the movement's row, in the table and key column that sv derives from codtipomov,
 * inside a transaction. When that write fails, it rolls back and passes the exception and SQL text
 * to InsertarLog, which, like InsertarLogRuc, adds a row to LOG_FAC_ELECTRONICA and drops its own
 * errors. The connection, command, transaction and SQL text are instance fields that each of these
 * methods reassigns, so calls on one instance must not overlap. The getQR variants each return a
 * System.Drawing image of the given text, built with different QR libraries and sizes.
 */
using RestSharp;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Web.UI.WebControls;
using System.Windows.Forms;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Xml;
using BD;
using Gma.QrCodeNet.Encoding.Windows.Render;
using Gma.QrCodeNet.Encoding;
using QRCoder;
using Image= System.Drawing.Image;

namespace MiFacturaServices
{
    public class Funcion
    {
        /// <summary>
        /// InsertarKuDE, InsertarLog and InsertarLogRuc each overwrite these fields, so their
        /// values only hold until the next of those calls.
        /// </summary>
        SqlConnection cnn;
        SqlCommand cmd;
        SqlTransaction myTrans;
        SqlDataReader dr;
        string sql;
        
        /// <summary>
        /// Gives, for a movement type (codtipomov), the table to update and the name of its key
        /// column, both used as SQL text in InsertarKuDE.
        /// </summary>
        MineNex.Ventas sv = new MineNex.Ventas();

        /// <summary>
        /// These three methods return true only when ok is exactly "true" (ordinal and
        /// case-sensitive, so "True" gives false); the result depends on ok alone, and a null ok
        /// throws NullReferenceException.
        /// </summary>
        public bool Mensaje(string ok, long codigo, short codtipomov)
        {
            return ok.Equals("true");
        }
        public bool IsRucOk(string ok, long codigo, string ruc)
        {
            return ok.Equals("true");
        }

        public bool Estado(string ok, string codigo)
        {
            return ok.Equals("true");
        }
        public void InsertarKuDE(string Kude, string XmlFirmado, string ID,string ok, long codigo, short codtipomov)
        {
            ABD d = new ABD();
            using (cnn = d.Abrir())
            {
                // The movement code goes into the WHERE clause as a number. The four values go in
                // as parameters after ValorLiteral, so the text NULL is stored as a database NULL.
                sql = " UPDATE " + sv.tablamov(codtipomov) + "  SET KUDE = @kude, XML_FIRMADO = @xmlFirmado, " + Environment.NewLine +
                    " ID_ELECTRONICA = @idElectronica, MIFACTURA_OK = @ok" +
                    " WHERE " + sv.campoCodmov(codtipomov) + " =" + codigo.ToString();
                // The transaction is begun before the try, so a failure to start it reaches the
                // caller. Rollback is given this same name.
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarKuDE");
                try
                {
                    cmd = new SqlCommand(sql, cnn);
                    cmd.Transaction = myTrans;
                    cmd.Parameters.AddWithValue("@kude", ValorLiteral(Kude));
                    cmd.Parameters.AddWithValue("@xmlFirmado", ValorLiteral(XmlFirmado));
                    cmd.Parameters.AddWithValue("@idElectronica", ValorLiteral(ID));
                    cmd.Parameters.AddWithValue("@ok", ValorLiteral(ok));
                    cmd.ExecuteNonQuery();
                    myTrans.Commit();
                }
                catch (Exception ex)
                {
                    if (myTrans != null)
                    {
                        myTrans.Rollback("InsertarKuDE");
                    }
                    // sql is read into the message before InsertarLog overwrites that field and
                    // cnn. The using block still disposes the connection it opened, because it
                    // keeps its own reference to it.
                    InsertarLog(ex.ToString() + Environment.NewLine + sql, codigo, codtipomov);
                }
            }
        }
        /// <summary>
        /// Turns a value written as an SQL literal into the plain value for a parameter. null, or
        /// NULL in any case with spaces around it, gives DBNull. A leading N is dropped, one pair
        /// of surrounding quotes is removed and doubled quotes are undone: "N'it''s'" becomes
        /// "'it''s'" and then it's. Anything else comes back as passed and untrimmed, so "N'abc"
        /// with no closing quote stays "N'abc".
        /// </summary>
        private static object ValorLiteral(string valor)
        {
            if (valor == null)
                return DBNull.Value;
            string v = valor.Trim();
            if (v.Equals("NULL", StringComparison.OrdinalIgnoreCase))
                return DBNull.Value;
            if (v.StartsWith("N'", StringComparison.OrdinalIgnoreCase))
                v = v.Substring(1);
            if (v.Length >= 2 && v.StartsWith("'") && v.EndsWith("'"))
                return v.Substring(1, v.Length - 2).Replace("''", "'");
            return valor;
        }
        /// <summary>
        /// Adds one log row stamped with the server's GETDATE(), after turning single quotes into
        /// double quotes; a null descripcion throws. Opening the connection is outside the try, so
        /// a failure there reaches the caller, while a failed insert is dropped and the connection
        /// is closed in finally.
        /// </summary>
        public void InsertarLog(string descripcion, long codigo, long codtipomov)
        {
            ABD d = new ABD();
            cnn = d.Abrir();
            descripcion = descripcion.Replace("'", "\"");
            sql = "INSERT INTO LOG_FAC_ELECTRONICA(DESCRIPCION, CODTIPOMOV, CODIGO, FECGRA)" +
                "VALUES(@descripcion, " + codtipomov.ToString() + " ," + codigo.ToString() + ", GETDATE()) ";
            try
            {
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@descripcion", descripcion);
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {

            }
            finally
            {
                cnn.Close();
            }
        }
        /// <summary>
        /// Writes the same kind of row as InsertarLog, but CODIGO gets the RUC up to its first
        /// hyphen: "80012345-6" is stored as "80012345", and a RUC with no hyphen is stored whole.
        /// A null ruc fails inside the try and is dropped like an insert error.
        /// </summary>
        public void InsertarLogRuc(string descripcion, long codtipomov, string ruc)
        {
            ABD d = new ABD();
            cnn = d.Abrir();
            descripcion = descripcion.Replace("'", "\"");
            sql = "INSERT INTO LOG_FAC_ELECTRONICA(DESCRIPCION, CODTIPOMOV, CODIGO, FECGRA)" +
                "VALUES(@descripcion, " + codtipomov.ToString() + " ,@ruc, GETDATE()) ";
            try
            {
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@descripcion", descripcion);
                cmd.Parameters.AddWithValue("@ruc", ruc.Split('-')[0]);
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {

            }
            finally
            {
                cnn.Close();
            }
        }
        /// <summary>
        ///  Recupera el valor de un nodo
        /// </summary>
        /// <param name="doc">Documento XML</param>
        /// <param name="field">Nodo a buscar</param>
        /// <returns>valor del nodo</returns>
        public string GetValue(XmlDocument doc, string field)
        {
            // Searches by tag name over the whole document and takes the first match in document
            // order, then returns the Value of its first child: for <a>5</a> that gives "5". If
            // the element has no children, or its first child is an element (whose Value is null),
            // this throws NullReferenceException instead of returning null.
            XmlNode node = doc.GetElementsByTagName(field).Item(0);
            if (node == null)
            {
                return null;
            }
            else
            {
                return node.ChildNodes[0].Value.ToString();
            }
        }
        /// <summary>
        ///  Recupera el valor de un nodo
        /// </summary>
        /// <param name="doc">Documento XML</param>
        /// <param name="field">Nodo a buscar</param>
        /// <returns>valor del nodo</returns>
        public string GetValue(XmlDocument doc, string field, int index)
        {
            // Does the same lookup but returns the child at index: with <a>x<!--c-->y</a>, index 2
            // gives "y". An index past the last child also ends in NullReferenceException.
            XmlNode node = doc.GetElementsByTagName(field).Item(0);
            if (node == null)
            {
                return null;
            }
            else
            {
                return node.ChildNodes[index].Value.ToString();
            }
        }
        /// <summary>
        ///  Recupera el valor de un nodo
        /// </summary>
        /// <param name="doc">Documento XML</param>
        /// <param name="field">Nodo a buscar</param>
        /// <returns>valor del nodo</returns>
        public string GetValue(XmlNode doc, string field)
        {
            // Here field is an XPath evaluated from doc, not a tag name: "dRucEm" matches only
            // direct children and ".//dRucEm" matches any descendant. Without a namespace manager,
            // an unprefixed name does not match elements in a default namespace, so such a search
            // returns null.
            XmlNode node = doc.SelectNodes(field).Item(0);
            if (node == null)
            {
                return null;
            }
            else
            {
                return node.ChildNodes[0].Value.ToString();
            }
        }
        /// <summary>
        /// Si existe un nodo determinado en un XML
        /// </summary>
        /// <param name="doc">Documento XML</param>
        /// <param name="field">Nodo a buscar</param>
        /// <returns>true si el nodo existe</returns>
        public bool ExistNode(XmlDocument doc, string field)
        {
            // Searches by tag name over the whole document, the same lookup as the first GetValue.
            XmlNode node = doc.GetElementsByTagName(field).Item(0);
            if (node == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// si existe un nodo en un xmlnode
        /// </summary>
        public bool ExistNode(XmlNode doc, string field)
        {
            // field is an XPath evaluated from doc, as in the XmlNode overload of GetValue.
            XmlNode node = doc.SelectSingleNode(field);
            if (node == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        ///  Recupera el valor de un nodo
        /// </summary>
        /// <param name="doc">Documento XML</param>
        /// <param name="field">Nodo a buscar</param>
        /// <returns>valor del nodo</returns>
        public string NodoQR(XmlDocument doc, string field)
        {
            // Uses the same lookup as the first GetValue and fails in the same ways.
            XmlNode node = doc.GetElementsByTagName(field).Item(0);
            if (node == null)
            {
                return null;
            }
            else
            {
                return node.ChildNodes[0].Value.ToString();
            }
        }

        /// <summary>
        /// Obtiene la imagen del QR para la Factura Electronica
        /// </summary>
        /// <param name="enlace">Enlace del QR</param>
        /// <returns>Imagen del QR</returns>
        public static Image getQR(string enlace)
        {
            // Uses level H error correction, and each module is 250 pixels inside a two-module
            // quiet zone, so the smallest code (21 modules) gives a square of (21 + 2×2)×250 =
            // 6250 pixels.
            QrEncoder enc = new QrEncoder(ErrorCorrectionLevel.H);

            QrCode barcode = enc.Encode(enlace);
            // 1. Instance the the class

            GraphicsRenderer render = new GraphicsRenderer(new FixedModuleSize(250, QuietZoneModules.Two), System.Drawing.Brushes.Black, System.Drawing.Brushes.White);
            // 2. Declare a MemoryStream, left open: the image reads from it while it lives
            MemoryStream memoryStream = new MemoryStream();
            render.WriteToStream(barcode.Matrix, ImageFormat.Png, memoryStream);
            // Rewinds the stream, because writing leaves the position at the end and
            // Image.FromStream reads from the current position.
            memoryStream.Position = 0;
            //Cargar imagen QR
            return Image.FromStream(memoryStream);
        }

        /// <summary>
        /// Obtiene la imagen del QR para la Factura Electronica
        /// </summary>
        /// <param name="enlace">Enlace del QR</param>
        /// <returns>Imagen del QR</returns>
        public static Image getQR2(string enlace)
        {
            var QR = new QRCodeGenerator();
            var Datos = QR.CreateQrCode(enlace, QRCodeGenerator.ECCLevel.Q);
            var code = new QRCode(Datos);
            // Draws 30 pixels per module with QRCoder's 4-module quiet zones, so a 21-module code
            // is (21 + 8)×30 = 870 pixels square before ResizeImage scales it to 120×120.
            var imgBMP = code.GetGraphic(30, System.Drawing.Color.Black, System.Drawing.Color.White, true);
            return ResizeImage(imgBMP, 120, 120);
        }
        /// <summary>
        /// Obtiene la imagen del QR para la Factura Electronica
        /// </summary>
        /// <param name="enlace">Enlace del QR</param>
        /// <returns>Imagen del QR</returns>
        public static Image getQR3(string enlace)
        {
            System.Windows.Forms.PictureBox ptbxImage = new PictureBox();
            var QR = new QRCodeGenerator();
            var Datos = QR.CreateQrCode(enlace, QRCodeGenerator.ECCLevel.H);
            var render = new XamlQRCode(Datos);
            var DrawingImage = render.GetGraphic(2);

            // The drawing, at 2 units per module, is written to qr.Png in the current working
            // directory and read back fully into memory, so the file is not held open. Each call
            // overwrites that same file.
            SaveDrawingToFile(DrawingImage.Drawing, "qr.Png", 1);
            return  Image.FromStream(new MemoryStream(File.ReadAllBytes("qr.Png")));
        }
        /// <summary>
        /// Obtiene la imagen del QR para la Factura Electronica
        /// </summary>
        /// <param name="enlace">Enlace del QR</param>
        /// <returns>Imagen del QR</returns>
        public static Image getQR4(string enlace)
        {
            var QR = new QRCodeGenerator();
            var Datos = QR.CreateQrCode(enlace, QRCodeGenerator.ECCLevel.H);
            var render = new QRCode(Datos);
            System.Web.UI.WebControls.Image ptbxImage = new System.Web.UI.WebControls.Image();
            ptbxImage.Height = 150;
            ptbxImage.Width = 150;
            using (Bitmap bm = render.GetGraphic(20))
            {
                using (MemoryStream memoryStream = new MemoryStream())
                {
                    bm.Save(memoryStream, ImageFormat.Png);

                    var byteImage = memoryStream.ToArray();

                    ptbxImage.ImageUrl = "data:image/png;base64," + Convert.ToBase64String(byteImage);
                }
            }
            
            // The returned image is a new render at 20 pixels per module with quiet zones (580
            // pixels square for a 21-module code), scaled to 150×150.
            return  ResizeImage(render.GetGraphic(20), 150, 150);

        }
        /// <summary>
        /// Rasterises a WPF Drawing to a PNG at 96 DPI, on a bitmap of the drawing's scaled size
        /// cut to whole pixels. For example, bounds 58.6 wide at scale 1 give a bitmap 58 pixels
        /// wide.
        /// </summary>
        public static void SaveDrawingToFile(Drawing drawing, string fileName, double scale)//Adjust the scale according to your needs
        {
            var drawingVisual = new DrawingVisual();

            using (DrawingContext drawingContext = drawingVisual.RenderOpen())
            {
                // Pushed in this order, the translation acts first and the scale after it, so a
                // point p lands at (p − bounds origin)×scale, inside the bitmap.
                drawingContext.PushTransform(new ScaleTransform(scale, scale));
                drawingContext.PushTransform(new TranslateTransform(-drawing.Bounds.X, -drawing.Bounds.Y));
                drawingContext.DrawDrawing(drawing);
            }

            var width = drawing.Bounds.Width * scale;
            var height = drawing.Bounds.Height * scale;

            var bitmap = new RenderTargetBitmap((int)width, (int)height, 96, 96, PixelFormats.Pbgra32);

            // This runs after the using block has closed the DrawingContext; the visual's content
            // is only committed on close, so rendering earlier would give an empty image.
            bitmap.Render(drawingVisual);

            PngBitmapEncoder encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            using (var stream = new FileStream(fileName, FileMode.Create))
                encoder.Save(stream);
        }
        /// <summary>
        /// Stretches the whole source onto a new width×height bitmap without keeping its aspect
        /// ratio.
        /// </summary>
        public static Bitmap ResizeImage(Image image, int width, int height)
        {
            var destRect = new Rectangle(0, 0, width, height);
            var destImage = new Bitmap(width, height);

            if (image.HorizontalResolution > 0 && image.VerticalResolution > 0) // libgdiplus (Mono) gives a new Bitmap 0 DPI, which SetResolution refuses
                destImage.SetResolution(image.HorizontalResolution, image.VerticalResolution);

            using (var graphics = Graphics.FromImage(destImage))
            {
                // SourceCopy writes the pixels as they are, instead of blending them over the new
                // bitmap's transparent background.
                graphics.CompositingMode = CompositingMode.SourceCopy;
                graphics.CompositingQuality = CompositingQuality.HighQuality;
                graphics.InterpolationMode = InterpolationMode.High;
                graphics.SmoothingMode = SmoothingMode.HighQuality;
                graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;

                using (var wrapMode = new ImageAttributes())
                {
                    // Tiling at the edges stops the interpolation from sampling outside the
                    // source, which would otherwise fade the border pixels.
                    wrapMode.SetWrapMode(WrapMode.Tile);
                    graphics.DrawImage(image, destRect, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, wrapMode);
                }
            }
            return destImage;
        }
    }
}
