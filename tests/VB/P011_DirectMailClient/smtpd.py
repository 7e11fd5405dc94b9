# Local SMTP server for 009/011's tests (started by ./servers): Debian's python3-aiosmtpd on
# 127.0.0.1:10425, ESMTP with AUTH LOGIN/PLAIN (any user, password "p"). Each message is saved as
# <folder>/NNNN.eml after two lines: the envelope sender and the recipients.
import os, sys, signal
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

folder = sys.argv[1]

class Save:
    async def handle_DATA(self, server, session, envelope):
        name = os.path.join(folder, "%04d.eml" % len(os.listdir(folder)))
        with open(name, "wb") as f:
            f.write(("%s\n%s\n" % (envelope.mail_from, ",".join(envelope.rcpt_tos))).encode())
            f.write(envelope.original_content)
        return "250 OK"

def login(server, session, envelope, mechanism, data):
    return AuthResult(success=data.password == b"p")

smtp = Controller(Save(), hostname="127.0.0.1", port=10425, ident="ESMTP aiosmtpd",
                  authenticator=login, auth_require_tls=False)
smtp.start()
signal.sigwait([signal.SIGTERM, signal.SIGINT])
smtp.stop()
