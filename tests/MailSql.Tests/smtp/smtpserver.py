# Test SMTP server for the MailSql tests: Debian's python3-aiosmtpd, listening on 127.0.0.1.
# Every message received is written to the spool folder as one .eml file whose first lines
# name the envelope sender and recipients. AUTH (PLAIN/LOGIN, no TLS) accepts one login only.
import os, sys, time, uuid
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult, LoginPassword

PORT = int(os.environ.get("MAILSQL_SMTP_PORT", "2525"))
SPOOL = os.environ.get("MAILSQL_SMTP_SPOOL", "/tmp/MailSql.smtp")
USER = b"mailuser"
PASSWORD = b"mailpass"


class Spool:
    async def handle_DATA(self, server, session, envelope):
        name = os.path.join(SPOOL, "%d-%s.eml" % (time.time_ns(), uuid.uuid4().hex))
        with open(name + ".tmp", "wb") as f:
            f.write(("X-Envelope-From: %s\r\n" % envelope.mail_from).encode())
            f.write(("X-Envelope-To: %s\r\n" % ",".join(envelope.rcpt_tos)).encode())
            f.write(envelope.original_content)
        os.rename(name + ".tmp", name)
        return "250 OK"


def authenticator(server, session, envelope, mechanism, auth_data):
    ok = isinstance(auth_data, LoginPassword) and auth_data.login == USER and auth_data.password == PASSWORD
    return AuthResult(success=ok, handled=False)


if __name__ == "__main__":
    os.makedirs(SPOOL, exist_ok=True)
    ctl = Controller(Spool(), hostname="127.0.0.1", port=PORT, authenticator=authenticator,
                     auth_require_tls=False, auth_required=False)
    ctl.start()
    print("SMTP test server on 127.0.0.1:%d, spool %s" % (PORT, SPOOL), flush=True)
    try:
        while True:
            time.sleep(3600)
    finally:
        ctl.stop()
