#!/usr/bin/env python3
"""A stand-in for the SMTP server the mails go to, which can't be had here.

An SMTP server on 127.0.0.1 (Debian's aiosmtpd does the protocol) that takes what
General.InviaEmail sends through System.Net.Mail.SmtpClient: AUTH LOGIN/PLAIN with the
account the start configures (web.config's UserSmtp/PswSmtp), then the message. Each
message is kept whole, as received, in a .eml file in --dir, after two added headers
X-MailFrom and X-RcptTo (the envelope: Bcc recipients appear only there). Run with
/usr/bin/python3.

    /usr/bin/python3 stubs/Smtp/smtp.py --port N --dir DIR --user U --password P
"""
import argparse
import datetime
import os
import threading

from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult


class Keep:
    """Writes each message to DIR/<time>.eml."""

    def __init__(self, folder):
        self.folder = folder

    async def handle_DATA(self, server, session, envelope):
        name = datetime.datetime.now().strftime("%Y%m%d-%H%M%S-%f") + ".eml"
        tmp = os.path.join(self.folder, "." + name)
        with open(tmp, "wb") as f:
            f.write(f"X-MailFrom: {envelope.mail_from}\r\nX-RcptTo: {', '.join(envelope.rcpt_tos)}\r\n".encode())
            f.write(envelope.original_content)
        os.replace(tmp, os.path.join(self.folder, name))
        return "250 OK"


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--port", type=int, default=25)
    p.add_argument("--dir", required=True)
    p.add_argument("--user", default="")
    p.add_argument("--password", default="")
    a = p.parse_args()
    os.makedirs(a.dir, exist_ok=True)
    account = (a.user.encode(), a.password.encode())

    def authenticate(server, session, envelope, mechanism, auth_data):
        return AuthResult(success=(auth_data.login, auth_data.password) == account, handled=False)

    smtp = Controller(Keep(a.dir), hostname="127.0.0.1", port=a.port, authenticator=authenticate,
                      auth_require_tls=False)
    smtp.start()
    threading.Event().wait()


if __name__ == "__main__":
    main()
