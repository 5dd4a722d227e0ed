/*
 * Builds email messages with MimeKit and sends them over SMTP with MailKit. The
 * System.Net.Mail.SmtpClient given at construction supplies only the host, port and credentials,
 * and the sender address is fixed for the instance. Most methods build the message first:
 * recipients, an HTML body, inline images keyed by content ID and file attachments. Each method
 * then creates its own MailKit client, removes XOAUTH2, connects, authenticates, sends and
 * disconnects. The overloads differ in how they report progress (a string passed by ref, an ILog
 * sink, or thrown exceptions) and in whether bad addresses or files are skipped or stop the send;
 * the two taking requestReadReceipt also choose TLS mode from the port and retry socket failures
 * up to five times.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Net.Mail;
using System.Net.Mime;
using System.Net.Sockets;
using System.Drawing.Imaging;
using System.IO;
using MailKit;
using MailKit.Net.Smtp;
using MimeKit;
using MailKit.Security;
using Emailer;
using Attachment = System.Net.Mail.Attachment;

namespace EmailerMailKit
{
    /// <summary>
    /// Holds one sender address and a System.Net.Mail client used only as a settings holder; none
    /// of the methods call that client's own Send.
    /// </summary>
    public class EmailSender
    {
        /// <summary>
        /// Only Host, Port and Credentials are read from this object. Credentials must be set and
        /// must return a credential for this host and port, or the Authenticate calls throw before
        /// anything is sent.
        /// </summary>
        private System.Net.Mail.SmtpClient _smtpClient { get; set; }

        /// <summary>
        /// Goes into the From header of every message, with an empty display name except in
        /// EnviarCorreoSimple. It is also the fallback target for read receipts.
        /// </summary>
        private string _emailFrom { get; set; }

        /// <summary>
        /// The arguments are stored without checks, so a null client or address only fails later,
        /// when a message is built or a connection is opened.
        /// </summary>
        public EmailSender(System.Net.Mail.SmtpClient smtpClient, string emailFrom)
        {
            this._smtpClient = smtpClient;
            this._emailFrom = emailFrom;
        }

        /// <summary>
        /// Sends to a single recipient, with cc and bcc given as comma-separated strings. Nothing
        /// is logged, and any parse, file or SMTP failure propagates to the caller. cc, bcc and
        /// attachment must be non-null, because Trim and Length are called on them; embeddedImages
        /// may be null.
        /// </summary>
        public void SendEmail(string emailTo, string subject, string message, string cc, string bcc, string[] attachment, Hashtable embeddedImages)
        {
            MimeMessage messageToSend = new MimeMessage();
            messageToSend.From.Add(new MailboxAddress("", this._emailFrom));
            // emailTo is wrapped as one mailbox, whereas the later overloads parse it as a list.
            messageToSend.To.Add(new MailboxAddress("", emailTo));
            messageToSend.Subject = subject;
            BodyBuilder builder = new BodyBuilder();
            // The text is sent only as HTML; no plain-text alternative is built.
            builder.HtmlBody = message;
            if (!cc.Trim().Equals(""))
            {
                foreach (InternetAddress mailbox in InternetAddressList.Parse(cc))
                    messageToSend.Cc.Add(mailbox);
            }
            if (embeddedImages != null)
            {
                // Each key becomes a content ID that the HTML can reference. A key "logo" with PNG
                // bytes is shown by <img src="cid:logo">. Keys must be strings and values byte
                // arrays, or the casts throw InvalidCastException.
                foreach (object key in embeddedImages.Keys)
                {
                    // Every image gets the same file name, "image.png", so the ContentId set next
                    // is the only thing that tells them apart.
                    MimeEntity mimeEntity = builder.LinkedResources.Add("image.png", new MemoryStream((byte[]) embeddedImages[(string) key]), new CancellationToken());
                    // This replaces the ID the builder generated, so the cid reference in the HTML
                    // must match the Hashtable key exactly.
                    mimeEntity.ContentId = key.ToString();
                }
            }
            // Same parsing rule as cc. Bcc addresses take part in delivery but are not written
            // into the sent headers.
            if (!bcc.Trim().Equals(""))
            {
                foreach (InternetAddress mailbox in InternetAddressList.Parse(bcc))
                    messageToSend.Bcc.Add(mailbox);
            }
            // An empty array skips this step. Each path is read from disk when it is added, so a
            // missing file throws here, before any connection is made.
            if (attachment.Length != 0)
            {
                foreach (string fileName in attachment)
                    builder.Attachments.Add(fileName, new CancellationToken());
            }
            // Builds the multipart body from whatever the builder holds at this moment, so every
            // HTML, image and attachment change must come before this line.
            messageToSend.Body = builder.ToMessageBody();
            // The client lives only for this call, and the using block disposes it even when a
            // step throws.
            using (MailKit.Net.Smtp.SmtpClient client = new MailKit.Net.Smtp.SmtpClient())
            {
                // Keeps MailKit from choosing token-based XOAUTH2 when the server advertises it,
                // so the username and password below are used.
                client.AuthenticationMechanisms.Remove("XOAUTH2");
                // Timeout is in milliseconds: 10000 allows 10 seconds per network operation.
                client.Timeout = 10000;
                // With Auto, MailKit uses SSL from the first byte on port 465 and otherwise
                // upgrades with STARTTLS when the server offers it.
                client.Connect(this._smtpClient.Host, this._smtpClient.Port, SecureSocketOptions.Auto);
                // GetCredential is asked for this host and port twice, once for the username and
                // once for the password.
                client.Authenticate(this._smtpClient.Credentials.GetCredential(this._smtpClient.Host, this._smtpClient.Port, null).UserName, this._smtpClient.Credentials.GetCredential(this._smtpClient.Host, this._smtpClient.Port, null).Password);
                client.Send(messageToSend);
                // Passing true sends QUIT before the socket is closed.
                client.Disconnect(true);
            }
        }

        /// <summary>
        /// Same pipeline as above, but it appends progress and error lines to log. Because log is a
        /// ref parameter, the caller's string already holds every line written before an exception
        /// escapes. Bad Cc or Bcc entries and attachments are logged and skipped; connection,
        /// authentication and send failures still throw.
        /// </summary>
        public void SendEmail(
          string emailTo,
          string subject,
          string message,
          string[] cc,
          string[] bcc,
          string[] attachment,
          ref string log,
          Hashtable embeddedImages)
        {
            MimeMessage messageToSend = new MimeMessage();
            messageToSend.From.Add(new MailboxAddress("", this._emailFrom));
            // emailTo may hold several comma-separated addresses. A parse failure throws here,
            // before the first log line.
            foreach (InternetAddress mailbox in InternetAddressList.Parse(emailTo))
                messageToSend.To.Add(mailbox);
            // ToString(true) writes the addresses in their encoded header form.
            log = log + "Para = " + messageToSend.To.ToString(true) + "  \n";
            messageToSend.Subject = subject;
            BodyBuilder builder = new BodyBuilder();
            builder.HtmlBody = message;
            if (embeddedImages != null)
            {
                foreach (object key in embeddedImages.Keys)
                {
                    MimeEntity mimeEntity = builder.LinkedResources.Add("image.png", new MemoryStream((byte[]) embeddedImages[(string) key]), new CancellationToken());
                    mimeEntity.ContentId = key.ToString();
                }
            }
            // Each array entry is parsed on its own, so if the second of three entries fails, the
            // first and third are still added. Blank entries are skipped; a null entry, or a null
            // array, throws outside the try.
            if (cc.Length != 0)
            {
                foreach (string dir in cc)
                {
                    if (!dir.Trim().Equals(""))
                    {
                        try
                        {
                            foreach (InternetAddress mailbox in InternetAddressList.Parse(dir))
                                messageToSend.Cc.Add(mailbox);
                            // The whole Cc list is logged after each entry, so with two entries
                            // the second line repeats the first address.
                            log = log + "--Con copia = " + messageToSend.Cc.ToString(true) + "  \n";
                        }
                        catch (Exception ex)
                        {
                            log = log + "--Error al agregar con copia= " + cc + ex + "  \n";
                        }
                    }
                }
            }
            // Follows the same per-entry rule as cc, but successful Bcc additions are not logged.
            if (bcc.Length != 0)
            {
                foreach (string dir in bcc)
                {
                    if (!dir.Trim().Equals(""))
                    {
                        try
                        {
                            foreach (InternetAddress mailbox in InternetAddressList.Parse(dir))
                                messageToSend.Bcc.Add(mailbox);
                        }
                        catch (Exception ex)
                        {
                            log = log + "--Error al agregar bcc= " + cc + ex + "  \n";
                        }
                    }
                }
            }
            if (attachment.Length != 0)
            {
                // Each file is attached on its own, so one that fails to load is logged by name
                // and the rest are still attached.
                foreach (string fileName in attachment)
                {
                    try
                    {
                        builder.Attachments.Add(fileName, new CancellationToken());
                    }
                    catch (Exception ex)
                    {
                        log = log + "--Error al agregar atachment= " + fileName + " " + ex + "  \n";
                    }
                }
            }
            messageToSend.Body = builder.ToMessageBody();
            // A new client is created per call and disposed when the block ends, whether it ends
            // normally or by an exception.
            using (MailKit.Net.Smtp.SmtpClient client = new MailKit.Net.Smtp.SmtpClient())
            {
                client.AuthenticationMechanisms.Remove("XOAUTH2");
                // 50000 ms, so this overload waits up to 50 seconds per network operation.
                client.Timeout = 50000;
                // Each step is logged before and after it runs, so the last line in log shows
                // which step failed.
                log = log + "--Se procederá a conectar con el host" + this._smtpClient.Host + "  \n";
                client.Connect(this._smtpClient.Host, this._smtpClient.Port, SecureSocketOptions.Auto);
                log = log + "--Host Conectado\n";
                log = log + "--Se procederá a la autenticación puerto + " + this._smtpClient.Port.ToString() + " \n";
                client.Authenticate(this._smtpClient.Credentials.GetCredential(this._smtpClient.Host, this._smtpClient.Port, null).UserName, this._smtpClient.Credentials.GetCredential(this._smtpClient.Host, this._smtpClient.Port, null).Password);
                log = log + "--Autenticado Correctamente\n";
                log = log + "--Se procederá a enviar el correo\n";
                client.Send(messageToSend);
                log = log + "--Correo Enviado \n";
                log = log + "--Se procederá a desconectar del servidor \n";
                client.Disconnect(true);
                log = log + "--Desconectado Correctamente \n";
            }
        }

        /// <summary>
        /// Async version of the overload above that reports through ILog with a level number. It
        /// passes 0 for progress, 1 only for the "sent" line and 2 for errors. timeout is in
        /// seconds, and bad Cc, Bcc or attachment entries are logged and skipped instead of
        /// stopping the send.
        /// </summary>
        public async Task SendEmailAsync(
          string emailTo,
          string subject,
          string message,
          string[] cc,
          string[] bcc,
          string[] attachment,
          ILog log,
          int timeout,
          Hashtable embeddedImages)
        {
            MimeMessage messageToSend = new MimeMessage();
            messageToSend.From.Add(new MailboxAddress("", this._emailFrom));
            // Several comma-separated recipients are accepted. A parse failure throws before
            // anything is logged.
            foreach (InternetAddress mails in InternetAddressList.Parse(emailTo))
                messageToSend.To.Add(mails);
            log.Register("Para = " + messageToSend.To.ToString(true) + "  \n", 0);
            messageToSend.Subject = subject;
            BodyBuilder builder = new BodyBuilder();
            builder.HtmlBody = message;
            if (embeddedImages != null)
            {
                foreach (object entry in embeddedImages.Keys)
                {
                    // Same inline-image rule as above: shared file name, Hashtable key as content
                    // ID, and string keys with byte-array values required.
                    MimeEntity imagen = builder.LinkedResources.Add("image.png", new MemoryStream((byte[]) embeddedImages[(string) entry]), new CancellationToken());
                    imagen.ContentId = entry.ToString();
                }
            }
            // Entries are handled one by one inside try, so one bad address is logged at level 2
            // and the others are kept. A null entry or null array throws outside the try.
            if (cc.Length != 0)
            {
                foreach (string dir in cc)
                {
                    if (!dir.Trim().Equals(""))
                    {
                        try
                        {
                            foreach (InternetAddress mails in InternetAddressList.Parse(dir))
                                messageToSend.Cc.Add(mails);
                            log.Register("--Con copia = " + messageToSend.Cc.ToString(true) + "  \n", 0);
                        }
                        catch (Exception ex)
                        {
                            log.Register("--Error al agregar con copia= " + cc + ex + "  \n", 2);
                        }
                    }
                }
            }
            if (bcc.Length != 0)
            {
                foreach (string dir in bcc)
                {
                    if (!dir.Trim().Equals(""))
                    {
                        try
                        {
                            foreach (InternetAddress mails in InternetAddressList.Parse(dir))
                                messageToSend.Bcc.Add(mails);
                        }
                        catch (Exception ex)
                        {
                            log.Register("--Error al agregar bcc= " + cc + ex + "  \n", 2);
                        }
                    }
                }
            }
            // A missing or unreadable file is logged with its path and the remaining files are
            // still attached.
            if (attachment.Length != 0)
            {
                foreach (string fileName in attachment)
                {
                    try
                    {
                        builder.Attachments.Add(fileName, new CancellationToken());
                    }
                    catch (Exception ex)
                    {
                        log.Register("--Error al agregar atachment= " + fileName + " " + ex + "  \n", 2);
                    }
                }
            }
            // All builder changes must come before this line.
            messageToSend.Body = builder.ToMessageBody();
            using (MailKit.Net.Smtp.SmtpClient client = new MailKit.Net.Smtp.SmtpClient())
            {
                client.AuthenticationMechanisms.Remove("XOAUTH2");
                // The seconds are converted to milliseconds, so a timeout of 30 gives 30000 ms per
                // network operation.
                client.Timeout = timeout * 1000;
                log.Register("--Se procederá a conectar con el host  \n", 0);
                // No cancellation token is passed, so only the Timeout above limits each step.
                await client.ConnectAsync(this._smtpClient.Host, this._smtpClient.Port, SecureSocketOptions.Auto);
                log.Register("--Host Conectado\n", 0);
                log.Register("--Se procederá a la autenticación\n", 0);
                // The username and password come from the configured credentials for this host and
                // port.
                await client.AuthenticateAsync(this._smtpClient.Credentials.GetCredential(this._smtpClient.Host, this._smtpClient.Port, null).UserName, this._smtpClient.Credentials.GetCredential(this._smtpClient.Host, this._smtpClient.Port, null).Password);
                log.Register("--Autenticado Correctamente\n", 0);
                log.Register("--Se procederá a enviar el correo\n", 0);
                await client.SendAsync(messageToSend);
                // This is the only line this method logs at level 1, and it is reached only after
                // SendAsync returns.
                log.Register("--Correo Enviado \n", 1);
                log.Register("--Se procederá a desconectar del servidor \n", 0);
                await client.DisconnectAsync(true);
                log.Register("--Desconectado Correctamente \n", 0);
            }
        }

        /// <summary>
        /// Sends a fixed plain-text test message to one address. It forces SSL on connect with TLS
        /// 1.2 and writes the raw SMTP conversation to smtp_adjusted.log in the process's current
        /// directory. Failures are logged at level 2 and rethrown.
        /// </summary>
        public async Task EnviarCorreoSimple(string toEmail, ILog log)
        {
            // 1. Armado del mensaje
            var message = new MimeMessage();
            // Unlike the other methods, this one uses a fixed display name beside the sender
            // address.
            message.From.Add(new MailboxAddress("Tu Nombre", _emailFrom));
            // MailboxAddress.Parse accepts exactly one address and throws on invalid input, before
            // any log line is written.
            message.To.Add(MailboxAddress.Parse(toEmail));
            message.Subject = "Prueba completa SMTP";
            message.Body = new TextPart("plain")
            {
                Text = "Mensaje de prueba con SSLOnConnect y TLS1.2"
            };

            // 2. Cliente con log de protocolo en archivo
            using (var client = new MailKit.Net.Smtp.SmtpClient(new ProtocolLogger("smtp_adjusted.log", true)))
            {
                // The protocol logger is created with append set to true, so each run adds to the
                // same file instead of replacing it.
                client.AuthenticationMechanisms.Remove("XOAUTH2");

                // --- TLS ---
                client.SslProtocols = System.Security.Authentication.SslProtocols.Tls12;

                // Token de cancelación (30s)
                var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30));

                // Level 0 marks progress lines; level 1 is reserved for the success line and level
                // 2 for errors.
                log.Register("--Intentando conectar al servidor SMTP (SSLOnConnect, TLS1.2)...\n", 0);

                // Every step sits in one try, so a failure in connect, authenticate, send or
                // disconnect reaches the catches below.
                try
                {
                    // 3. Conexión con SslOnConnect
                    await client.ConnectAsync(
                        _smtpClient.Host,
                        _smtpClient.Port,
                        SecureSocketOptions.SslOnConnect,
                        cts.Token);

                    log.Register("--Host conectado correctamente\n", 0);

                    // 4. Autenticación
                    await client.AuthenticateAsync(
                        _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).UserName,
                        _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).Password);
                    log.Register("--Autenticado correctamente\n", 0);

                    // 5. Envío
                    await client.SendAsync(message);
                    log.Register("--Correo enviado con éxito\n", 1);

                    // 6. Desconexión
                    await client.DisconnectAsync(true);
                    log.Register("--Desconectado correctamente\n", 0);
                }
                catch (OperationCanceledException)
                {
                    // Of the steps here, only ConnectAsync receives the 30-second token, so a
                    // cancellation is reported as a connect timeout and rethrown as
                    // TimeoutException naming host and port.
                    log.Register("❌ Timeout al conectar al servidor SMTP\n", 2);
                    throw new TimeoutException($"Timeout al conectar al servidor SMTP {_smtpClient.Host}:{_smtpClient.Port}");
                }
                catch (Exception ex)
                {
                    // Any other failure is logged with its type name and message. The bare throw
                    // then rethrows the same exception with its stack trace.
                    log.Register($"❌ Error en ConnectAsync u otro paso: {ex.GetType().Name}: {ex.Message}\n", 2);
                    throw;
                }
            }
        }

        /// <summary>
        /// The strictest variant. A bad Cc or Bcc entry stops the send, at least one attachment
        /// file must exist, a read receipt can be requested, TLS mode is chosen from the port, and
        /// socket failures are retried. Exceptions thrown by the method itself are plain Exceptions
        /// whose Message is a short Spanish text, with an inner Exception reading "short". The
        /// original error is written only to the log.
        /// </summary>
        public async Task SendEmailAsync(string emailTo, string subject, string message, string[] cc, string[] bcc, string[] attachment, ILog log, int timeout, bool requestReadReceipt, string NotificarRecepcionA = "", Hashtable embeddedImages = null)
        {
            MimeMessage messageToSend = new MimeMessage();
            messageToSend.From.Add(new MailboxAddress("", this._emailFrom));
            // emailTo may list several addresses. A parse failure throws here, unwrapped.
            foreach (InternetAddress mails in InternetAddressList.Parse(emailTo))
                messageToSend.To.Add(mails);
            log.Register("Para = " + messageToSend.To.ToString(true) + "\n");
            messageToSend.Subject = subject;
            BodyBuilder builder = new BodyBuilder() { HtmlBody = message };

            if (embeddedImages != null)
            {
                foreach (object entry in embeddedImages.Keys)
                {
                    // A new GUID per image gives every linked resource its own file name; the HTML
                    // still finds each image by its ContentId.
                    MimeEntity img = builder.LinkedResources.Add($"{Guid.NewGuid()}.png", new MemoryStream((byte[])embeddedImages[(string)entry]), new CancellationToken());
                    img.ContentId = entry.ToString();
                }
            }

            // A null or empty cc array is accepted and simply adds no copies.
            if (cc != null && cc.Length > 0)
            {
                foreach (string dir in cc)
                {
                    // IsNullOrWhiteSpace also skips null entries, which the older overloads would
                    // throw on.
                    if (!string.IsNullOrWhiteSpace(dir))
                    {
                        try
                        {
                            foreach (InternetAddress mails in InternetAddressList.Parse(dir))
                                messageToSend.Cc.Add(mails);
                            log.Register("--Con copia = " + messageToSend.Cc.ToString(true) + "\n");
                        }
                        catch (Exception ex)
                        {
                            // Here a bad entry aborts the whole send before any connection is
                            // made. The parse error's text goes to the log only.
                            log.Register($"--Error al agregar CC: {ex.Message}\n", 2);
                            throw new Exception("--Error al agregar CC.", new Exception("short"));
                        }
                    }
                }
            }

            // Bcc follows the same all-or-nothing rule as Cc.
            if (bcc != null && bcc.Length > 0)
            {
                foreach (string dir in bcc)
                {
                    if (!string.IsNullOrWhiteSpace(dir))
                    {
                        try
                        {
                            foreach (InternetAddress mails in InternetAddressList.Parse(dir))
                                messageToSend.Bcc.Add(mails);
                        }
                        catch (Exception ex)
                        {
                            log.Register($"--Error al agregar BCC: {ex.Message}\n", 2);
                            throw new Exception("--Error al agregar BCC.", new Exception("short"));
                        }
                    }
                }
            }

            // Verificar archivos adjuntos antes de adjuntarlos
            bool algunArchivoExiste = false;
            // Only paths that exist on disk are attached; missing ones are logged at level 2. With
            // {"a.pdf" present, "b.xml" missing}, one file is attached and the send continues.
            if (attachment != null && attachment.Length > 0)
            {
                foreach (string dir in attachment)
                {
                    if (!string.IsNullOrWhiteSpace(dir) && File.Exists(dir))
                    {
                        // File.Exists passed, but an error while reading the file here is not
                        // caught and escapes unwrapped.
                        builder.Attachments.Add(dir, new CancellationToken());
                        algunArchivoExiste = true;
                        log.Register($"--Archivo adjuntado: {dir}\n");
                    }
                    else
                    {
                        log.Register($"--Archivo no encontrado o ruta inválida: {dir}\n", 2);
                    }
                }
            }

            // Reached with no attachment when every path was missing, or when the array was null
            // or empty. The method then throws without connecting.
            if (!algunArchivoExiste)
            {
                var mensajeCorto = "No se encontró el archivo del comprobante para adjuntar.";
                var mensajeLargo = "--No hay archivos válidos para adjuntar. El correo no será enviado.";
                log.Register($"{mensajeLargo}\n", 2);
                throw new Exception(mensajeCorto, new Exception("short"));
            }

            // The receipt is requested through the Disposition-Notification-To header, which goes
            // to NotificarRecepcionA or, when that is blank, to the sender address.
            if (requestReadReceipt)
            {
                if (string.IsNullOrWhiteSpace(NotificarRecepcionA))
                    NotificarRecepcionA = _emailFrom;

                messageToSend.Headers.Add("Disposition-Notification-To", NotificarRecepcionA);
            }

            // Built once before the loop, so every retry sends the same body.
            messageToSend.Body = builder.ToMessageBody();

            // Reconexión con estrategia de reintentos
            int intentos = 0;
            // The loop ends when enviado turns true or when a catch throws, which caps the
            // attempts at five.
            bool enviado = false;

            while (!enviado && intentos < 5)
            {
                intentos++;
                log.Register($"--Intento {intentos} de conexión al servidor SMTP\n");

                // Each attempt gets a fresh client, so no half-open connection state carries over
                // into the next try.
                using (var client = new MailKit.Net.Smtp.SmtpClient())
                {
                    client.AuthenticationMechanisms.Remove("XOAUTH2");
                    // 90000 ms is applied to each network operation, not to the whole attempt.
                    client.Timeout = 90000; // 90 s de espera máxima

                    SecureSocketOptions seguridad;
                    // Port 465 uses implicit TLS, and 587 requires STARTTLS, so connecting fails
                    // if the server does not offer it. Any other port, such as 25, connects
                    // without encryption, unlike the Auto mode used above.
                    if (_smtpClient.Port == 465)
                        seguridad = SecureSocketOptions.SslOnConnect;
                    else if (_smtpClient.Port == 587)
                        seguridad = SecureSocketOptions.StartTls;
                    else
                        seguridad = SecureSocketOptions.None;

                    try
                    {
                        log.Register("--Conectando al host...\n");
                        // Only the connect step is timed. DateTime.Now is local wall-clock time.
                        var inicio = DateTime.Now;

                        // ConfigureAwait(false) lets the rest of the method continue on a
                        // thread-pool thread. No cancellation token is passed.
                        await client.ConnectAsync(_smtpClient.Host, _smtpClient.Port, seguridad).ConfigureAwait(false);
                        var duracion = DateTime.Now - inicio;
                        log.Register($"--Host conectado en {duracion.TotalSeconds:F2} s\n");

                        log.Register("--Autenticando...\n");
                        await client.AuthenticateAsync(
                            _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).UserName,
                            _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).Password
                        );
                        log.Register("--Autenticado correctamente\n");

                        log.Register("--Enviando correo...\n");
                        await client.SendAsync(messageToSend).ConfigureAwait(false);
                        // Set only after SendAsync returns, so a failure in any earlier step
                        // leaves the loop running or an exception thrown.
                        enviado = true;
                        log.Register("--Correo enviado exitosamente\n", 1);
                    }
                    catch (SocketException ex)
                    {
                        // SocketException is the only error that is retried. The text is chosen in
                        // case this fifth attempt ends the loop.
                        string mensajeCorto;

                        // Reply-code text in the message is checked first; a socket error without
                        // those codes gets the connection-failure text.
                        if (ex.Message.Contains("5.1.3"))
                            mensajeCorto = "Dirección de correo inválida o inexistente.";
                        else if (ex.Message.Contains("authentication") || ex.Message.Contains("535"))
                            mensajeCorto = "Error de autenticación SMTP. Verifique usuario o contraseña.";
                        else if (ex is SocketException)
                            mensajeCorto = "Error de conexión SMTP. El servidor no respondió o la red está inestable.";
                        else
                            mensajeCorto = $"Error al enviar el correo: {ex.Message}";

                        log.Register($"--Error de conexión SMTP (intento {intentos}): {ex.Message}\n", 2);

                        if (intentos < 5)
                        {
                            // The wait grows linearly: 3, 6, 9 and 12 seconds after attempts one
                            // to four. The longest total wait before the fifth attempt is 30
                            // seconds.
                            int espera = 3000 * intentos;
                            log.Register($"--Reintentando en {espera / 1000} segundos...\n");
                            await Task.Delay(espera);
                        }
                        else
                        {
                            log.Register("--Todos los intentos fallaron. No se pudo enviar el correo.\n", 2);
                            // After the fifth socket failure the method throws the short text; the
                            // socket error itself is left in the log.
                            throw new Exception(mensajeCorto, new Exception("short"));
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any other error, such as an authentication failure, a rejected recipient
                        // or a TLS failure, is not retried. A message containing "535" gives the
                        // authentication text, "5.1.3" gives the invalid-address text, and
                        // anything else is passed on inside a generic text.
                        string mensajeCorto;

                        if (ex.Message.Contains("5.1.3"))
                            mensajeCorto = "Dirección de correo inválida o inexistente.";
                        else if (ex.Message.Contains("authentication") || ex.Message.Contains("535"))
                            mensajeCorto = "Error de autenticación SMTP. Verifique usuario o contraseña.";
                        else if (ex is SocketException)
                            mensajeCorto = "Error de conexión SMTP. El servidor no respondió o la red está inestable.";
                        else
                            mensajeCorto = $"Error al enviar el correo: {ex.Message}";

                        log.Register($"--Error general al enviar correo (intento {intentos}): {ex.Message}\n", 2);
                        throw new Exception(mensajeCorto, new Exception("short"));
                    }
                    finally
                    {
                        // This finally runs after the catch body, so on a retry the delay above
                        // happens before this disconnect check.
                        if (client.IsConnected)
                        {
                            try
                            {
                                // Disconnect errors are only logged, so they replace neither the
                                // exception already on its way out nor a successful send.
                                await client.DisconnectAsync(true);
                                log.Register("--Desconectado correctamente\n");
                            }
                            catch (Exception ex)
                            {
                                log.Register($"--Error al desconectar: {ex.Message}\n", 2);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Follows the same flow as the overload above, with the same recipient, image,
        /// read-receipt, port and retry rules. It has no attachment step, so it never fails for a
        /// missing file.
        /// </summary>
        public async Task SendEmailAsync2(string emailTo, string subject, string message, string[] cc, string[] bcc, string[] attachment, ILog log, int timeout, bool requestReadReceipt, string NotificarRecepcionA = "", Hashtable embeddedImages = null)
        {
            MimeMessage messageToSend = new MimeMessage();
            messageToSend.From.Add(new MailboxAddress("", this._emailFrom));
            // Several recipients are accepted; a parse failure throws unwrapped before any log
            // line.
            foreach (InternetAddress mails in InternetAddressList.Parse(emailTo))
                messageToSend.To.Add(mails);
            log.Register("Para = " + messageToSend.To.ToString(true) + "\n");
            messageToSend.Subject = subject;
            BodyBuilder builder = new BodyBuilder() { HtmlBody = message };

            if (embeddedImages != null)
            {
                foreach (object entry in embeddedImages.Keys)
                {
                    // Each image gets a GUID file name and is referenced from the HTML by its
                    // Hashtable key as content ID.
                    MimeEntity img = builder.LinkedResources.Add($"{Guid.NewGuid()}.png", new MemoryStream((byte[])embeddedImages[(string)entry]), new CancellationToken());
                    img.ContentId = entry.ToString();
                }
            }

            // A null or empty array is accepted, but one bad entry aborts the send before any
            // connection.
            if (cc != null && cc.Length > 0)
            {
                foreach (string dir in cc)
                {
                    if (!string.IsNullOrWhiteSpace(dir))
                    {
                        try
                        {
                            foreach (InternetAddress mails in InternetAddressList.Parse(dir))
                                messageToSend.Cc.Add(mails);
                            log.Register("--Con copia = " + messageToSend.Cc.ToString(true) + "\n");
                        }
                        catch (Exception ex)
                        {
                            log.Register($"--Error al agregar CC: {ex.Message}\n", 2);
                            throw new Exception("--Error al agregar CC.", new Exception("short"));
                        }
                    }
                }
            }

            if (bcc != null && bcc.Length > 0)
            {
                foreach (string dir in bcc)
                {
                    if (!string.IsNullOrWhiteSpace(dir))
                    {
                        try
                        {
                            foreach (InternetAddress mails in InternetAddressList.Parse(dir))
                                messageToSend.Bcc.Add(mails);
                        }
                        catch (Exception ex)
                        {
                            log.Register($"--Error al agregar BCC: {ex.Message}\n", 2);
                            throw new Exception("--Error al agregar BCC.", new Exception("short"));
                        }
                    }
                }
            }

            // The receipt goes to NotificarRecepcionA, falling back to the sender address when
            // that is blank.
            if (requestReadReceipt)
            {
                if (string.IsNullOrWhiteSpace(NotificarRecepcionA))
                    NotificarRecepcionA = _emailFrom;

                messageToSend.Headers.Add("Disposition-Notification-To", NotificarRecepcionA);
            }

            messageToSend.Body = builder.ToMessageBody();

            // Reconexión con estrategia de reintentos
            int intentos = 0;
            bool enviado = false;

            // Up to five attempts; only a SocketException leads to another pass.
            while (!enviado && intentos < 5)
            {
                intentos++;
                log.Register($"--Intento {intentos} de conexión al servidor SMTP\n");

                using (var client = new MailKit.Net.Smtp.SmtpClient())
                {
                    client.AuthenticationMechanisms.Remove("XOAUTH2");
                    client.Timeout = 90000; // 90 s de espera máxima

                    SecureSocketOptions seguridad;
                    // 465 uses implicit TLS, 587 requires STARTTLS, and any other port connects in
                    // plain text.
                    if (_smtpClient.Port == 465)
                        seguridad = SecureSocketOptions.SslOnConnect;
                    else if (_smtpClient.Port == 587)
                        seguridad = SecureSocketOptions.StartTls;
                    else
                        seguridad = SecureSocketOptions.None;

                    try
                    {
                        log.Register("--Conectando al host...\n");
                        var inicio = DateTime.Now;

                        await client.ConnectAsync(_smtpClient.Host, _smtpClient.Port, seguridad).ConfigureAwait(false);
                        var duracion = DateTime.Now - inicio;
                        log.Register($"--Host conectado en {duracion.TotalSeconds:F2} s\n");

                        log.Register("--Autenticando...\n");
                        await client.AuthenticateAsync(
                            _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).UserName,
                            _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).Password
                        );
                        log.Register("--Autenticado correctamente\n");

                        log.Register("--Enviando correo...\n");
                        await client.SendAsync(messageToSend).ConfigureAwait(false);
                        // Ends the loop on the first successful send.
                        enviado = true;
                        log.Register("--Correo enviado exitosamente\n", 1);
                    }
                    catch (SocketException ex)
                    {
                        string mensajeCorto;

                        if (ex.Message.Contains("5.1.3"))
                            mensajeCorto = "Dirección de correo inválida o inexistente.";
                        else if (ex.Message.Contains("authentication") || ex.Message.Contains("535"))
                            mensajeCorto = "Error de autenticación SMTP. Verifique usuario o contraseña.";
                        else if (ex is SocketException)
                            mensajeCorto = "Error de conexión SMTP. El servidor no respondió o la red está inestable.";
                        else
                            mensajeCorto = $"Error al enviar el correo: {ex.Message}";

                        log.Register($"--Error de conexión SMTP (intento {intentos}): {ex.Message}\n", 2);

                        if (intentos < 5)
                        {
                            // Delays of 3, 6, 9 and 12 seconds follow attempts one to four.
                            int espera = 3000 * intentos;
                            log.Register($"--Reintentando en {espera / 1000} segundos...\n");
                            await Task.Delay(espera);
                        }
                        else
                        {
                            log.Register("--Todos los intentos fallaron. No se pudo enviar el correo.\n", 2);
                            throw new Exception(mensajeCorto, new Exception("short"));
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors other than socket errors are mapped to a short text and thrown at
                        // once, with no retry.
                        string mensajeCorto;

                        if (ex.Message.Contains("5.1.3"))
                            mensajeCorto = "Dirección de correo inválida o inexistente.";
                        else if (ex.Message.Contains("authentication") || ex.Message.Contains("535"))
                            mensajeCorto = "Error de autenticación SMTP. Verifique usuario o contraseña.";
                        else if (ex is SocketException)
                            mensajeCorto = "Error de conexión SMTP. El servidor no respondió o la red está inestable.";
                        else
                            mensajeCorto = $"Error al enviar el correo: {ex.Message}";

                        log.Register($"--Error general al enviar correo (intento {intentos}): {ex.Message}\n", 2);
                        throw new Exception(mensajeCorto, new Exception("short"));
                    }
                    finally
                    {
                        // Disconnect is tried only while connected, and its failure is logged
                        // rather than thrown.
                        if (client.IsConnected)
                        {
                            try
                            {
                                await client.DisconnectAsync(true);
                                log.Register("--Desconectado correctamente\n");
                            }
                            catch (Exception ex)
                            {
                                log.Register($"--Error al desconectar: {ex.Message}\n", 2);
                            }
                        }
                    }
                }
            }
        }

    }
}
