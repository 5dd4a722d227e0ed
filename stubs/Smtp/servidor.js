// Stand-in for the mail (SMTP) server that EmailerMailKit's EmailSender sends to: the npm package
// smtp-server does the protocol (AUTH PLAIN/LOGIN, STARTTLS, implicit TLS). Listens on 127.0.0.1 on two
// free ports: plain (with STARTTLS) and implicit TLS (as port 465 does, for EnviarCorreoSimple).
// Keeps each message as <n>.eml in the folder, its envelope first as X-Envelope-From/X-Envelope-To
// headers (so Bcc can be seen). Makes a self-signed certificate for 127.0.0.1 in the folder (cert.pem),
// for the caller to trust. Prints "puertos <plain> <tls>" once both listen.
// Use: node servidor.js <folder> <user> <password>
const { SMTPServer } = require('smtp-server');
const { execFileSync } = require('child_process');
const fs = require('fs');
const path = require('path');

const [carpeta, usuario, clave] = process.argv.slice(2);
fs.mkdirSync(carpeta, { recursive: true });
const key = path.join(carpeta, 'key.pem'), cert = path.join(carpeta, 'cert.pem');
execFileSync('openssl', ['req', '-x509', '-newkey', 'rsa:2048', '-nodes', '-days', '2', '-subj', '/CN=127.0.0.1',
  '-addext', 'subjectAltName=IP:127.0.0.1', '-keyout', key, '-out', cert], { stdio: 'ignore' });
let numero = 0;

function servidor(secure) {
  return new SMTPServer({
    secure, key: fs.readFileSync(key), cert: fs.readFileSync(cert), logger: false,
    authMethods: ['PLAIN', 'LOGIN'], allowInsecureAuth: true,
    onAuth(auth, session, listo) {
      if (auth.username === usuario && auth.password === clave) listo(null, { user: usuario });
      else listo(new Error('535 5.7.8 Authentication credentials invalid'));
    },
    onData(stream, session, listo) {
      const archivo = fs.createWriteStream(path.join(carpeta, `${++numero}.eml`));
      archivo.write(`X-Envelope-From: ${session.envelope.mailFrom.address}\r\n` +
        `X-Envelope-To: ${session.envelope.rcptTo.map(r => r.address).join(', ')}\r\n`);
      stream.pipe(archivo);
      archivo.on('finish', () => listo(null));
    },
  });
}

const plano = servidor(false), tls = servidor(true);
plano.listen(0, '127.0.0.1', () => tls.listen(0, '127.0.0.1', () =>
  console.log(`puertos ${plano.server.address().port} ${tls.server.address().port}`)));
