#!/usr/bin/env python3
"""Stand-in for the SMTP server: Debian's aiosmtpd on 127.0.0.1:2525, AUTH accepted without TLS (any login), each
message kept as <folder>/<n>.eml with its envelope in X-Envelope-From / X-Envelope-To headers."""
import os, sys, time, itertools
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

FOLDER = sys.argv[1] if len(sys.argv) > 1 else 'mail'
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 2525
os.makedirs(FOLDER, exist_ok=True)
COUNTER = itertools.count(1)


class Keep:
    async def handle_DATA(self, server, session, envelope):
        name = '%d-%04d.eml' % (time.time() * 1000, next(COUNTER))
        head = 'X-Envelope-From: %s\r\nX-Envelope-To: %s\r\n' % (envelope.mail_from, ', '.join(envelope.rcpt_tos))
        with open(os.path.join(FOLDER, name), 'wb') as fh:
            fh.write(head.encode() + envelope.original_content)
        return '250 OK'


controller = Controller(Keep(), hostname='127.0.0.1', port=PORT, auth_require_tls=False,
                        authenticator=lambda *a: AuthResult(success=True))
controller.start()
while True:
    time.sleep(3600)
