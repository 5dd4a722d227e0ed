#!/usr/bin/env bash
# ejemplo.sh: ABD_O, Configuracion, FirmaDigital, e-mail, reports, sales and RUC queries, against the stand-ins
set -e
cd "$(dirname "$0")"
dotnet build Integrador.sln -nologo -v q >/dev/null
[ -d stubs/Smtp/node_modules ] || (cd stubs/Smtp && npm ci --silent)
T=$(mktemp -d) P=$(shuf -i 20000-60000 -n 1) R=$PWD
W=$((P + 1))
cp -r src/Sistema/bin/Debug/net48/. $T && sed -i "s/127.0.0.1,14330/127.0.0.1,$P/" $T/appsettings.json
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port $P --data $T/ejemplo.db --script db/schema.sql >/dev/null & SQL=$!
node stubs/Smtp/servidor.js $T/correo facturas@empresa.com.py clave >$T/smtp & SMTP=$!
dotnet stubs/MiFactura/bin/Debug/net10.0/MiFactura.dll --port $W >/dev/null & WS=$!
trap 'kill $SQL $SMTP $WS; rm -rf $T' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/$P) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/$W) 2>/dev/null && read -r _ PUERTO _ <$T/smtp; do sleep 0.5; done
cat >$T/Ejemplo.cs <<'EOF'
using System; using System.Data; using System.Data.SqlClient; using System.IO;
class Log : Emailer.ILog { public void Register(string t, int n = 0) { if (n > 0) Console.Write(t); } }
class Ejemplo { static void Main(string[] a) {
  // BD.ABD_O: the "Oracle" connection, handed on to the database that appsettings.json names
  var cn = new BD.ABD().Abrir();
  new SqlCommand("INSERT INTO ARTICULO VALUES (1, 'Pollo entero')", cn).ExecuteNonQuery();
  foreach (DataRow f in new BD.ABD_O().probarConexion().Rows) Console.WriteLine("ABD_O: " + f[0] + " " + f[1]);
  // SentConfiguracion: store the outgoing mail setup and read it back
  var cfg = new SentConfiguracion.Configuracion();
  cfg.InsertarConfiguracionMail(a[0], "127.0.0.1", "facturas@empresa.com.py", "clave", "facturas@empresa.com.py", "", "", "");
  DataRow m = cfg.DsRecuperarConfiguracionMail().Rows[0];
  Console.WriteLine("Configuracion: " + m["HOST"] + ":" + m["PUERTO"] + " " + m["CREDENCIALMAIL"]);
  // FirmaDigital: encrypt and sign a text with the .p12 certificate
  var firma = new FirmaDigital.ProcesosFirmaTxt(a[1], "prueba123", "cobrador prueba");
  Console.WriteLine("FirmaDigital: " + firma.Encriptar("Factura 001-001-0000001").Substring(0, 24) + "...");
  File.WriteAllText("firma.txt", firma.Firmar("Factura 001-001-0000001"));
  // EmailerMailKit: send the signature with that setup
  var smtp = new System.Net.Mail.SmtpClient((string)m["HOST"], int.Parse((string)m["PUERTO"])) { Credentials = new System.Net.NetworkCredential((string)m["CREDENCIALMAIL"], (string)m["CREDENCIALPASSW"]) };
  new EmailerMailKit.EmailSender(smtp, (string)m["CorreoDeEnvio"]).SendEmailAsync("cliente@correo.com.py", "Factura 001-001-0000001", "<p>Adjuntamos la firma.</p>", new string[0], new string[0], new[] { "firma.txt" }, new Log(), 30, false).Wait();
  // TalnoTec.Informes: the currency report of company 1, one Detalle row per currency
  new SqlCommand("INSERT INTO MONEDA VALUES (1, 'GS', 'GUARANIES', 'Gs.', 0, 1, 1) INSERT INTO MONEDA VALUES (2, 'USD', 'DOLARES', 'U$S', 1, 0, 1)", cn).ExecuteNonQuery();
  foreach (DataRow f in new TalnoTec.Informes { empCodigo = 1, empDescripcion = "EMPRESA DEMO S.A." }.infMoneda(1).Tables["Detalle"].Rows) Console.WriteLine("Informes: " + f["Campo1"] + " " + f["Campo2"] + " " + f["Campo3"] + " decimales " + f["Campo4"]);
  // MineNex.Ventas: a scale ticket as the scale hands it over, then its lines as the point of sale reads them
  new SqlCommand("INSERT INTO PRODUCTOS (CODPRODUCTO, DESPRODUCTO, CODIGOORIGINAL, CODEMPRESA) VALUES (1, 'POLLO ENTERO', 'P01', 1)", cn).ExecuteNonQuery();
  var ticket = new DataTable(); foreach (var c in "ticket,Fecha,SucPertenece,vendedor,CodigoOriginal,Cantidad,Precio,Importe,Hora".Split(',')) ticket.Columns.Add(c, typeof(object));
  ticket.Rows.Add("T001", "15/12/2026", "1", 1, "P01", 2.4m, 25000m, 60000m, "10:30");
  var ventas = new MineNex.Ventas(); Console.WriteLine("Ventas: InsertarDeBalanza " + ventas.InsertarDeBalanza(ticket, 1, 1));
  foreach (DataRow f in ventas.DsRecorrerBalanza("T001", "15/12/2026", "10:30", 1, 1).Rows) Console.WriteLine("Ventas: ticket " + f["CODTICKET"] + " " + f["DESPRODUCTO"] + " " + f["PESOTOTAL"] + " kg " + f["IMPORTE"]);
  // MiFacturaServices.RucConsulta: a taxpayer's name and state from the e-invoicing service
  var ruc = new MiFacturaServices.RucConsulta(a[2]).RetornoClienteDatos("80000002-1", 1);
  Console.WriteLine("RucConsulta: " + ruc.Ruc + " " + ruc.RazonSocial + " " + ruc.EstadoRucTxT);
} }
EOF
cd $T && mcs -nologo -nowarn:618 -r:System.Data,BD.dll,SentConfiguracion.dll,FirmaDigital.dll,EmailerMailKit.dll,TalnoTec.dll,MineNex.dll,MiFacturaServices.dll Ejemplo.cs
LANG=es_PY.UTF-8 MONO_IOMAP=all mono Ejemplo.exe $PUERTO $R/tests/Integrador.Tests/Datos/FirmaPrueba.p12 http://127.0.0.1:$W/ws/
grep -E "^(X-Envelope-To|Subject|Content-Disposition):" $T/correo/1.eml
