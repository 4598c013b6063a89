#!/usr/bin/python3
"""Stand-in for the SMTP server that the service's mail goes through (event mails with their
snapshots, notification and test mails): a mail sink on 127.0.0.1 built on aiosmtpd (Debian's
python3-aiosmtpd). Every mail it takes is stored whole as a file NNNN.eml in --out, and a line
"MAIL file | from | to | subject | attachments" is printed (and appended to --log).
With --user/--password it offers AUTH PLAIN/LOGIN without TLS and takes only that account.

  smtpsink.py [--port 2525] [--out mails] [--user U --password P] [--log FILE]
"""
import argparse, email, email.policy, itertools, os, threading, time
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult


class Sink:
    def __init__(self, args):
        self.args, self.lock, self.numbers = args, threading.Lock(), itertools.count(1)
        os.makedirs(args.out, exist_ok=True)

    def log(self, line):
        with self.lock:
            print(line, flush=True)
            if self.args.log:
                with open(self.args.log, 'a') as f:
                    f.write(line + '\n')

    def authenticate(self, server, session, envelope, mechanism, auth_data):
        ok = (auth_data.login.decode(), auth_data.password.decode()) == (self.args.user, self.args.password)
        self.log('AUTH %s %s' % (auth_data.login.decode(), 'ok' if ok else 'refused'))
        return AuthResult(success=ok)

    async def handle_DATA(self, server, session, envelope):
        name = os.path.join(self.args.out, '%04d.eml' % next(self.numbers))
        with open(name, 'wb') as f:
            f.write(envelope.original_content)
        message = email.message_from_bytes(envelope.original_content, policy=email.policy.default)
        attachments = [part.get_filename() or '' for part in message.iter_attachments()]
        self.log('MAIL %s | %s | %s | %s | %d' % (name, envelope.mail_from, ','.join(envelope.rcpt_tos),
                                                 message.get('Subject', ''), len(attachments)))
        return '250 OK'


def main():
    p = argparse.ArgumentParser(description='SMTP mail sink (127.0.0.1 only)')
    p.add_argument('--port', type=int, default=2525)
    p.add_argument('--out', default='mails', help='folder the mails are stored in')
    p.add_argument('--user', default='')
    p.add_argument('--password', default='')
    p.add_argument('--log', help='file the MAIL lines are appended to')
    args = p.parse_args()
    sink = Sink(args)
    auth = dict(authenticator=sink.authenticate, auth_require_tls=False, auth_required=True) if args.user else {}
    controller = Controller(sink, hostname='127.0.0.1', port=args.port, **auth)
    controller.start()
    sink.log('UP port %d' % args.port)
    try:
        while True:
            time.sleep(3600)
    except KeyboardInterrupt:
        controller.stop()


if __name__ == '__main__':
    main()
