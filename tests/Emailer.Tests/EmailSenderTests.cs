/*
 * These tests drive EmailSender's send variants against a local SMTP server given by the
 * ServidorSmtp fixture, then read back the last message it kept. The constructor writes one small
 * file and names a second file that is never created, so each test can mix a present and a missing
 * attachment. Recibido checks each received message the same way: recipients, subject, HTML body,
 * the inline image found by its content id, and the attachment. Failure tests compare the server's
 * message count before and after a call to show nothing was sent. Logging is checked through text
 * markers in a ref string, or through level numbers in Registro.Lineas.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using MimeKit;
using Xunit;

namespace Emailer.Tests
{
    /// <summary>Each way EmailSender sends, checked on the message the SMTP stand-in kept.</summary>
    [Collection("Correo")]
    public class EmailSenderTests
    {
        /// <summary>
        /// The cid "logo" must match both the key in Imagenes and the ContentId that Recibido looks
        /// up, or the Single call there throws.
        /// </summary>
        private const string Html = "<p>Factura adjunta</p><img src=\"cid:logo\">";
        /// <summary>
        /// These are arbitrary bytes, compared byte for byte with the decoded inline part.
        /// </summary>
        private static readonly byte[] Logo = { 0x89, 0x50, 0x4E, 0x47, 1, 2, 3 };
        private readonly ServidorSmtp srv;
        private readonly string factura, faltante;

        public EmailSenderTests(ServidorSmtp srv)
        {
            this.srv = srv;
            // xUnit builds a new instance for each test, so this file is rewritten before every
            // test, while faltante is only a path that never exists.
            factura = Path.Combine(srv.Carpeta, "factura.pdf");
            faltante = Path.Combine(srv.Carpeta, "no-existe.pdf");
            File.WriteAllText(factura, "%PDF-1.4 prueba");
        }

        /// <summary>
        /// A new Hashtable is built on each read, so one test's call cannot change the images
        /// another test sends.
        /// </summary>
        private static Hashtable Imagenes => new Hashtable { { "logo", Logo } };

        /// <summary>Checks the last message kept: recipients (Bcc only in the envelope), subject, HTML, image, attachment.</summary>
        private MimeMessage Recibido(string asunto, string[] para, string[] cc, string[] bcc, bool conAdjunto = true)
        {
            MimeMessage m = srv.Ultimo();
            Assert.Equal(asunto, m.Subject);
            Assert.Equal(para, m.To.Mailboxes.Select(d => d.Address));
            Assert.Equal(cc, m.Cc.Mailboxes.Select(d => d.Address));
            // Bcc addresses must not appear in any header. The test expects them only in
            // X-Envelope-To, together with To and Cc.
            Assert.Empty(m.Bcc);
            // Both sides are sorted and trimmed after splitting on commas, so order and spacing
            // don't matter. In the first test this means four addresses: one To, two Cc and one
            // Bcc.
            Assert.Equal(para.Concat(cc).Concat(bcc).OrderBy(d => d), m.Headers["X-Envelope-To"].Split(',').Select(d => d.Trim()).OrderBy(d => d));
            Assert.Equal(Html, m.HtmlBody);
            var imagen = (MimePart)m.BodyParts.Single(p => p.ContentId == "logo");
            Assert.Equal(Logo, Contenido(imagen));
            if (conAdjunto)
            {
                // Single fails on zero or on two attachments, so a missing file must be left out
                // rather than attached empty.
                var adjunto = (MimePart)m.Attachments.Single();
                Assert.Equal(Path.GetFileName(factura), adjunto.FileName);
                Assert.Equal("%PDF-1.4 prueba", System.Text.Encoding.ASCII.GetString(Contenido(adjunto)));
            }
            else
                Assert.Empty(m.Attachments);
            return m;
        }

        private static byte[] Contenido(MimePart parte)
        {
            var memoria = new MemoryStream();
            // DecodeTo undoes the transfer encoding, so the bytes compare with the raw file or
            // Logo content.
            parte.Content.DecodeTo(memoria);
            return memoria.ToArray();
        }

        [Fact]
        public void SendEmail_ConCopiasAdjuntoEImagen()
        {
            srv.Emisor(srv.Puerto).SendEmail("cliente@prueba.com.py", "Factura 001", Html, "conta@prueba.com.py, jefe@prueba.com.py", "archivo@prueba.com.py", new[] { factura }, Imagenes);
            Recibido("Factura 001", new[] { "cliente@prueba.com.py" }, new[] { "conta@prueba.com.py", "jefe@prueba.com.py" }, new[] { "archivo@prueba.com.py" });
        }

        [Fact]
        public void SendEmail_AdjuntoFaltanteODireccionMala_NoEnvia()
        {
            // Snapshot of the message count, so the test can prove the two failing calls below
            // sent nothing.
            int antes = srv.Cantidad;
            // In the plain overload, a missing attachment throws before anything is sent, and a
            // malformed Cc string surfaces as MimeKit's ParseException.
            Assert.Throws<FileNotFoundException>(() => srv.Emisor(srv.Puerto).SendEmail("cliente@prueba.com.py", "X", Html, "", "", new[] { faltante }, null));
            Assert.Throws<ParseException>(() => srv.Emisor(srv.Puerto).SendEmail("cliente@prueba.com.py", "X", Html, "no es correo", "", new string[0], null));
            Assert.Equal(antes, srv.Cantidad);
        }

        [Fact]
        public void SendEmail_ConLog_RegistraYOmiteCopiaMalaYAdjuntoFaltante()
        {
            string log = "";
            // The ref-log overload takes arrays. "no es correo" and the blank " " are dropped with
            // a log line instead of throwing, so only conta@ should reach Cc.
            srv.Emisor(srv.Puerto).SendEmail("cliente@prueba.com.py, otro@prueba.com.py", "Factura 002", Html,
                new[] { "conta@prueba.com.py", "no es correo", " " }, new[] { "archivo@prueba.com.py" }, new[] { factura, faltante }, ref log, Imagenes);
            Recibido("Factura 002", new[] { "cliente@prueba.com.py", "otro@prueba.com.py" }, new[] { "conta@prueba.com.py" }, new[] { "archivo@prueba.com.py" });
            Assert.Contains("--Error al agregar con copia=", log);
            Assert.Contains("--Error al agregar atachment=", log);
            Assert.Contains("--Correo Enviado", log);
        }

        [Fact]
        public async Task SendEmailAsync_RegistraPasosYAdjuntoFaltante()
        {
            // Registro keeps each logged line with a level. These tests expect 2 for errors and 1
            // for the sent message.
            var log = new Registro();
            await srv.Emisor(srv.Puerto).SendEmailAsync("cliente@prueba.com.py", "Factura 003", Html,
                new[] { "conta@prueba.com.py" }, new[] { "archivo@prueba.com.py" }, new[] { factura, faltante }, log, 30, Imagenes);
            Recibido("Factura 003", new[] { "cliente@prueba.com.py" }, new[] { "conta@prueba.com.py" }, new[] { "archivo@prueba.com.py" });
            Assert.Contains(log.Lineas, l => l.Nivel == 2 && l.Texto.StartsWith("--Error al agregar atachment="));
            Assert.Contains(log.Lineas, l => l.Nivel == 1 && l.Texto.StartsWith("--Correo Enviado"));
        }

        [Fact]
        public void SendEmail_ConLog_AdjuntoFaltantePrimero_AdjuntaLosDemas()
        {
            string log = "";
            // The missing file comes first, to show that one failed attachment doesn't stop the
            // files after it from being attached.
            srv.Emisor(srv.Puerto).SendEmail("cliente@prueba.com.py", "Factura 006", Html, new string[0], new string[0], new[] { faltante, factura }, ref log, Imagenes);
            Recibido("Factura 006", new[] { "cliente@prueba.com.py" }, new string[0], new string[0]);
            Assert.Contains("--Error al agregar atachment= " + faltante, log);
        }

        [Fact]
        public async Task SendEmailAsync_AdjuntoFaltantePrimero_AdjuntaLosDemas()
        {
            var log = new Registro();
            await srv.Emisor(srv.Puerto).SendEmailAsync("cliente@prueba.com.py", "Factura 007", Html, new string[0], new string[0], new[] { faltante, factura }, log, 30, Imagenes);
            Recibido("Factura 007", new[] { "cliente@prueba.com.py" }, new string[0], new string[0]);
            Assert.Contains(log.Lineas, l => l.Nivel == 2 && l.Texto.StartsWith("--Error al agregar atachment= " + faltante));
        }

        [Fact]
        public async Task SendEmailAsync_ConAcuse_AdjuntaLosQueExistenYPideAcuse()
        {
            var log = new Registro();
            await srv.Emisor(srv.Puerto).SendEmailAsync("cliente@prueba.com.py", "Factura 004", Html,
                new[] { "conta@prueba.com.py" }, new[] { "archivo@prueba.com.py" }, new[] { faltante, factura }, log, 30, true, "", Imagenes);
            MimeMessage m = Recibido("Factura 004", new[] { "cliente@prueba.com.py" }, new[] { "conta@prueba.com.py" }, new[] { "archivo@prueba.com.py" });
            Assert.Equal(ServidorSmtp.Usuario, m.Headers["Disposition-Notification-To"]);
            Assert.Contains(log.Lineas, l => l.Nivel == 2 && l.Texto.StartsWith("--Archivo no encontrado"));
            Assert.Contains(log.Lineas, l => l.Nivel == 1);
        }

        [Theory]
        [InlineData("conta@prueba.com.py", "no-existe.pdf", "No se encontró el archivo del comprobante para adjuntar.")]
        [InlineData("no es correo", null, "--Error al agregar CC.")]
        public async Task SendEmailAsync_ConAcuse_SinAdjuntoOConCopiaMala_NoEnvia(string cc, string adjunto, string error)
        {
            int antes = srv.Cantidad;
            // With false as the last argument, a missing attachment or a bad Cc aborts with a
            // plain Exception carrying the message in InlineData. In the first row the Cc is valid
            // and the file is missing. In the second row adjunto is null, so the existing factura
            // is used and only the Cc is bad.
            var ex = await Assert.ThrowsAsync<Exception>(() => srv.Emisor(srv.Puerto).SendEmailAsync("cliente@prueba.com.py", "X", Html,
                new[] { cc }, new string[0], new[] { adjunto == null ? factura : Path.Combine(srv.Carpeta, adjunto) }, new Registro(), 30, false));
            Assert.Equal(error, ex.Message);
            Assert.Equal(antes, srv.Cantidad);
        }

        [Fact]
        public async Task SendEmailAsync2_EnviaSinAdjuntosYAcuseAOtraDireccion()
        {
            var log = new Registro();
            // factura is passed here, yet Recibido is told to expect no attachment: this variant
            // sends none. Its receipt goes to the address given, not to the login user.
            await srv.Emisor(srv.Puerto).SendEmailAsync2("cliente@prueba.com.py", "Aviso 005", Html,
                new[] { "conta@prueba.com.py" }, new[] { "archivo@prueba.com.py" }, new[] { factura }, log, 30, true, "acuses@prueba.com.py", Imagenes);
            MimeMessage m = Recibido("Aviso 005", new[] { "cliente@prueba.com.py" }, new[] { "conta@prueba.com.py" }, new[] { "archivo@prueba.com.py" }, conAdjunto: false);
            Assert.Equal("acuses@prueba.com.py", m.Headers["Disposition-Notification-To"]);
            Assert.Contains(log.Lineas, l => l.Nivel == 1);
        }

        [Fact]
        public async Task EnviarCorreoSimple_PorTlsImplicito()
        {
            var log = new Registro();
            // PuertoTls is the fixture's implicit-TLS port, as the expected text body states.
            await srv.Emisor(srv.PuertoTls).EnviarCorreoSimple("cliente@prueba.com.py", log);
            MimeMessage m = srv.Ultimo();
            Assert.Equal("Prueba completa SMTP", m.Subject);
            Assert.Equal("cliente@prueba.com.py", m.To.Mailboxes.Single().Address);
            Assert.Equal("Mensaje de prueba con SSLOnConnect y TLS1.2", m.TextBody.TrimEnd());
            Assert.Contains(log.Lineas, l => l.Nivel == 1);
        }

        [Fact]
        public async Task ServidorQueNoResponde_Falla()
        {
            // Binding to port 0 gets a free port from the OS, and stopping the listener leaves
            // nothing listening there, so every connection attempt is refused with a
            // SocketException.
            var oyente = new TcpListener(IPAddress.Loopback, 0);
            oyente.Start();
            int puerto = ((IPEndPoint)oyente.LocalEndpoint).Port;
            oyente.Stop();
            var log = new Registro();
            Assert.Throws<SocketException>(() => srv.Emisor(puerto).SendEmail("cliente@prueba.com.py", "X", Html, "", "", new string[0], null));
            await Assert.ThrowsAsync<SocketException>(() => srv.Emisor(puerto).SendEmailAsync("cliente@prueba.com.py", "X", Html, new string[0], new string[0], new string[0], log, 5, null));
            await Assert.ThrowsAsync<SocketException>(() => srv.Emisor(puerto).EnviarCorreoSimple("cliente@prueba.com.py", log));
            // At least one of the failing calls above must log the error at level 2 before the
            // exception propagates.
            Assert.Contains(log.Lineas, l => l.Nivel == 2);
            // The variants with retries try five times (waiting 3+6+9+12 s) before giving up.
            var ex = await Assert.ThrowsAsync<Exception>(() => srv.Emisor(puerto).SendEmailAsync2("cliente@prueba.com.py", "X", Html, null, null, null, log, 5, false));
            Assert.Equal("Error de conexión SMTP. El servidor no respondió o la red está inestable.", ex.Message);
            // One "--Intento" line per try, so exactly five lines show that it retried four times
            // and did not stop early.
            Assert.Equal(5, log.Lineas.Count(l => l.Texto.StartsWith("--Intento")));
        }
    }
}
