#!/usr/bin/env python3
"""Stand-in SMTP server for tests and manual runs (not part of the product).

A small aiosmtpd (Debian python3-aiosmtpd) server on 127.0.0.1 that offers STARTTLS with the
given certificate and AUTH PLAIN/LOGIN after TLS, and stores every message it receives.
When --user is given only that user/password logs in; without it any login is accepted.

Usage:
  /usr/bin/python3 stubs/smtp_host.py --dir DIR --cert CERT.pem --key KEY.pem
                                      [--port 2525] [--host 127.0.0.1] [--user U --password P]

Each message becomes DIR/<time>-<n>.eml, written whole (tmp+rename): the message as received,
preceded by the envelope in two header lines (Bcc recipients are only there):
  X-Envelope-From: sender@x
  X-Envelope-To: a@x, b@x
"""
import argparse
import warnings
import itertools
import os
import signal
import ssl
import threading
import time

from aiosmtpd.controller import Controller
from aiosmtpd.smtp import SMTP, AuthResult

_seq = itertools.count(1)
# Mono's SmtpClient sends an HTML body as 7bit without folding its lines; like common MTAs,
# accept lines longer than RFC 5321's 1000 octets instead of refusing the message.
SMTP.line_length_limit = 1 << 20
warnings.filterwarnings("ignore", category=DeprecationWarning)


class StoreHandler:
    def __init__(self, folder):
        self.folder = folder

    async def handle_DATA(self, server, session, envelope):
        name = "%d-%06d.eml" % (int(time.time() * 1000), next(_seq))
        head = "X-Envelope-From: %s\r\nX-Envelope-To: %s\r\n" % (
            envelope.mail_from, ", ".join(envelope.rcpt_tos))
        content = envelope.original_content or envelope.content
        if isinstance(content, str):
            content = content.encode("utf-8")
        tmp = os.path.join(self.folder, "." + name + ".tmp")
        with open(tmp, "wb") as f:
            f.write(head.encode("ascii", "replace") + content)
        os.replace(tmp, os.path.join(self.folder, name))
        return "250 Message accepted for delivery"


def make_authenticator(user, password):
    def authenticate(server, session, envelope, mechanism, auth_data):
        login = getattr(auth_data, "login", b"") or b""
        secret = getattr(auth_data, "password", b"") or b""
        if user is None:
            return AuthResult(success=True)
        ok = login.decode("utf-8", "replace") == user and secret.decode("utf-8", "replace") == password
        return AuthResult(success=ok, handled=False)
    return authenticate


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--dir", required=True)
    p.add_argument("--cert", required=True)
    p.add_argument("--key", required=True)
    p.add_argument("--host", default="127.0.0.1")
    p.add_argument("--port", type=int, default=2525)
    p.add_argument("--user")
    p.add_argument("--password", default="")
    a = p.parse_args()
    os.makedirs(a.dir, exist_ok=True)
    tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    # Mono's SmtpClient negotiates STARTTLS as TLS 1.0, whose MD5+SHA1 handshake signature
    # OpenSSL 3 refuses unless the security level is 0.
    tls.minimum_version = ssl.TLSVersion.TLSv1
    tls.set_ciphers("DEFAULT:@SECLEVEL=0")
    tls.load_cert_chain(a.cert, a.key)
    controller = Controller(StoreHandler(a.dir), hostname=a.host, port=a.port,
                            tls_context=tls, require_starttls=True, auth_require_tls=True,
                            authenticator=make_authenticator(a.user, a.password))
    controller.start()
    stop = threading.Event()
    signal.signal(signal.SIGTERM, lambda *_: stop.set())
    signal.signal(signal.SIGINT, lambda *_: stop.set())
    print("smtp_host: listening on %s:%d, messages in %s" % (a.host, a.port, a.dir), flush=True)
    stop.wait()
    controller.stop()


if __name__ == "__main__":
    main()
