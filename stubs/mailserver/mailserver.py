"""Stand-in for the SMTP mail server that 010_FenrirexCore's Message sends through (the global
settings' SMTPServer1/SMTPPort1), on loopback: Debian's aiosmtpd, with this handler.

Each accepted message is kept as {store}/{recipient}/{time}.eml (the recipient in lower case), so
a test can read what the mailbox would have received. Like a real server that cannot deliver to
a domain which cannot exist, it refuses recipients in the reserved .invalid top-level domain
(RFC 2606) with 550, which lets a test meet a refusing server.
Usage: mailserver.py --port 2525 --store DIR   (needs python3-aiosmtpd)
"""
import argparse
import os
import sys
import threading
import time

from aiosmtpd.controller import Controller


class Mailboxes:
    def __init__(self, store):
        self.store = store

    async def handle_RCPT(self, server, session, envelope, address, rcpt_options):
        if address.rpartition("@")[2].lower().rstrip(".").endswith(".invalid"):
            return "550 5.1.2 Bad destination system address: the domain does not exist"
        envelope.rcpt_tos.append(address)
        return "250 OK"

    async def handle_DATA(self, server, session, envelope):
        name = f"{time.time_ns()}.eml"
        for recipient in envelope.rcpt_tos:
            folder = os.path.join(self.store, recipient.lower())
            os.makedirs(folder, exist_ok=True)
            with open(os.path.join(folder, name), "xb") as message:
                message.write(envelope.original_content)
        return "250 OK: message accepted for delivery"


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=2525)
    parser.add_argument("--store", required=True)
    args = parser.parse_args()
    controller = Controller(Mailboxes(args.store), hostname=args.host, port=args.port)
    controller.start()
    print(f"mail server on smtp://{args.host}:{args.port}", file=sys.stderr, flush=True)
    threading.Event().wait()


if __name__ == "__main__":
    main()
