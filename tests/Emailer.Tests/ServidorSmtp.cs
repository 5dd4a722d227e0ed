using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using Emailer;
using EmailerMailKit;
using MimeKit;
using Xunit;

namespace Emailer.Tests
{
    /// <summary>
    /// Starts the SMTP stand-in (stubs/Smtp, Node.js) with a fresh folder, and has Mono trust its
    /// certificate while the tests run (cert-sync into the user's store, taken out again at the end).
    /// Shared by the tests of the "Correo" collection.
    /// </summary>
    public class ServidorSmtp : IDisposable
    {
        public const string Usuario = "facturas@prueba.com.py", Clave = "clave";
        public readonly string Carpeta = Path.Combine(Path.GetTempPath(), "smtp-" + Guid.NewGuid().ToString("N"));
        public readonly int Puerto, PuertoTls;
        private readonly Process proceso;
        private readonly X509Certificate2 certificado;

        public ServidorSmtp()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "Integrador.sln")))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
            proceso = Process.Start(new ProcessStartInfo("node", $"\"{Path.Combine(dir, "stubs", "Smtp", "servidor.js")}\" \"{Carpeta}\" {Usuario} {Clave}")
            { UseShellExecute = false, RedirectStandardOutput = true });
            string[] puertos = proceso.StandardOutput.ReadLine().Split(' ');
            Puerto = int.Parse(puertos[1]);
            PuertoTls = int.Parse(puertos[2]);
            certificado = new X509Certificate2(Path.Combine(Carpeta, "cert.pem"));
            Process.Start(new ProcessStartInfo("cert-sync", $"--quiet --user \"{Path.Combine(Carpeta, "cert.pem")}\"") { UseShellExecute = false }).WaitForExit();
        }

        /// <summary>The sender as the program makes it: settings in a System.Net.Mail.SmtpClient.</summary>
        public EmailSender Emisor(int puerto) =>
            new EmailSender(new System.Net.Mail.SmtpClient("127.0.0.1", puerto) { Credentials = new NetworkCredential(Usuario, Clave) }, Usuario);

        public int Cantidad => Directory.GetFiles(Carpeta, "*.eml").Length;

        /// <summary>The last message the server kept.</summary>
        public MimeMessage Ultimo() => MimeMessage.Load(Path.Combine(Carpeta, Cantidad + ".eml"));

        public void Dispose()
        {
            if (!proceso.HasExited) proceso.Kill();
            using (var almacen = new X509Store(StoreName.Root, StoreLocation.CurrentUser))
            {
                almacen.Open(OpenFlags.ReadWrite);
                almacen.Remove(certificado);
            }
            string nuevos = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust");
            foreach (string archivo in Directory.GetFiles(nuevos))
                if (new X509Certificate2(archivo).Thumbprint == certificado.Thumbprint) File.Delete(archivo);
            Directory.Delete(Carpeta, true);
        }
    }

    [CollectionDefinition("Correo")]
    public class ColeccionCorreo : ICollectionFixture<ServidorSmtp> { }

    /// <summary>The caller's log: each line with its level (0 step, 1 sent, 2 error).</summary>
    public class Registro : ILog
    {
        public readonly List<(string Texto, int Nivel)> Lineas = new List<(string, int)>();
        public void Register(string texto, int nivel = 0) => Lineas.Add((texto, nivel));
        public override string ToString() => string.Concat(Lineas.Select(l => l.Texto));
    }
}
