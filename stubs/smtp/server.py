#!/usr/bin/python3
"""Stand-in for the mail server that "Email to SYRILIA" sends through: SMTP on port 587 (or
$SMTP_PORT) with STARTTLS required and any user name and password accepted (only the password
$SMTP_PASSWORD, when that is set), on Debian's python3-aiosmtpd. Its certificate (cert.pem, key.pem beside this file) is made on the first run
and then trusted in Mono's store (cert-sync --user, which keeps only the certificates it is given;
each one gets its own subject, as Mono's store files them by the subject's hash). Each message received is kept as one .eml
file in $SMTP_MAILDIR (default /tmp/smtp-standin), headed by the login, sender and recipients."""
import os
import signal
import ssl
import subprocess
import warnings

from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

warnings.filterwarnings("ignore", "Session.login_data")  # aiosmtpd's own use of it
HERE = os.path.dirname(os.path.realpath(__file__))
CERT, KEY = os.path.join(HERE, "cert.pem"), os.path.join(HERE, "key.pem")
MAILDIR = os.environ.get("SMTP_MAILDIR", "/tmp/smtp-standin")

if not os.path.exists(CERT):
    subprocess.run(["openssl", "req", "-x509", "-newkey", "rsa:2048", "-nodes", "-keyout", KEY, "-out", CERT,
                    "-days", "3650", "-subj", "/O=SMTP stand-in %d/CN=localhost" % os.getpid(), "-addext", "subjectAltName=DNS:localhost,IP:127.0.0.1"],
                   check=True, capture_output=True)
    subprocess.run(["cert-sync", "--user", CERT], check=True, capture_output=True)


def authenticate(server, session, envelope, mechanism, auth_data):
    session.login = auth_data.login.decode()
    password = auth_data.password.decode() if auth_data.password else ""
    return AuthResult(success=bool(auth_data.login and password) and password == os.environ.get("SMTP_PASSWORD", password))


class Keep:
    async def handle_DATA(self, server, session, envelope):
        os.makedirs(MAILDIR, exist_ok=True)
        name = os.path.join(MAILDIR, "%d.eml" % len(os.listdir(MAILDIR)))
        head = "X-Login: %s\r\nX-Mail-From: %s\r\nX-Rcpt-To: %s\r\n" % (
            getattr(session, "login", ""), envelope.mail_from, ", ".join(envelope.rcpt_tos))
        with open(name + ".part", "wb") as f:
            f.write(head.encode() + envelope.original_content)
        os.rename(name + ".part", name)
        return "250 Message accepted for delivery"


ctx = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
ctx.set_ciphers("DEFAULT:@SECLEVEL=0")  # Mono's TLS offers only older signature algorithms
ctx.load_cert_chain(CERT, KEY)
controller = Controller(Keep(), hostname="127.0.0.1", port=int(os.environ.get("SMTP_PORT", "587")),
                        tls_context=ctx, require_starttls=True, authenticator=authenticate,
                        auth_require_tls=True)
controller.start()
print("SMTP stand-in on port %d, keeping mail in %s" % (controller.port, MAILDIR), flush=True)
signal.pause()
