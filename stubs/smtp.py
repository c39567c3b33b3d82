# Mail server stand-in for mail.solvirel-e.example: SMTP on 127.0.0.1:587 with STARTTLS and AUTH
# (a user and password of the directory, checked by a bind), keeping each message it receives as
# a file in <folder>/mails. Usage: /usr/bin/python3 smtp.py <folder>
import os, ssl, subprocess, sys, time, uuid
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult, LoginPassword

folder = sys.argv[1]
os.makedirs(os.path.join(folder, "mails"), exist_ok=True)


def authenticator(server, session, envelope, mechanism, auth_data):
    ok = False
    if isinstance(auth_data, LoginPassword) and auth_data.password:
        user, _, domain = auth_data.login.decode().partition("@")
        dn = "uid=%s,ou=people,dc=%s,dc=example" % (user, domain.split(".")[0] or "solvirel-e")
        ok = subprocess.run(["ldapwhoami", "-x", "-H", "ldap://127.0.0.1:389/", "-D", dn,
                             "-w", auth_data.password.decode()], capture_output=True).returncode == 0
    return AuthResult(success=ok, handled=False)


class Handler:
    async def handle_DATA(self, server, session, envelope):
        name = os.path.join(folder, "mails", "%d-%s.eml" % (time.time() * 1000, uuid.uuid4().hex[:6]))
        with open(name, "wb") as f:
            f.write(b"X-Envelope-From: %s\r\nX-Envelope-To: %s\r\n" % (
                envelope.mail_from.encode(), ", ".join(envelope.rcpt_tos).encode()))
            f.write(envelope.original_content)
        return "250 OK"


context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.minimum_version = ssl.TLSVersion.TLSv1
context.set_ciphers("DEFAULT:@SECLEVEL=0")
context.load_cert_chain(os.path.join(folder, "cert.pem"), os.path.join(folder, "key.pem"))
controller = Controller(Handler(), hostname="127.0.0.1", port=587, tls_context=context,
                        require_starttls=True, authenticator=authenticator, auth_require_tls=True)
controller.start()
while True:
    time.sleep(3600)
