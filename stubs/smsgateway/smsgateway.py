"""Stand-in for the SMS gateways that 010_FenrirexCore's Sms.SmsProvider sends to, on loopback.

It takes the request forms of two of SmsProvider's providers and answers in the form that
SmsProvider's response parsing reads:
  Omantel, MoF form (registry value OmantelMof = 1; the provider's "username" names the gateway
    host, so a setting points it here):  POST https://{host}/MofApi/SendSms?Number=&Sms=
    with header ApiKey; answers "1" when sent, else Omantel's error number ("3" wrong key,
    "5" blank message, "6" too long, "8" no number, "9" invalid number).
  BulkSMS (Int, UK, USA, South Africa; plain HTTP to fixed host names, which the run's hosts
    file points here):  POST http://{host}/eapi/submission/send_sms/2/2.0?username=&password=
    &message=&msisdn=  answering "status|description|batch id": "0|IN_PROGRESS|id" when sent,
    "23|invalid credentials|" or "24|..." (data validation failed) otherwise.
The gateway has one account (--account user:password; the MoF form's ApiKey is its password).
Each message it sends is kept as a file {store}/{number}/{time}.txt holding the text, the
number written in digits without "+", so a test can read what a phone would have received.
Usage: smsgateway.py --port 8441 --store DIR --account user:password [--cert tls.crt --key tls.key]
"""
import argparse
import os
import re
import ssl
import sys
import time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

MAX_LENGTH = 160


class Gateway(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    store = user = password = None

    def answer(self, text):
        body = text.encode()
        self.send_response(200)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def fields(self):
        url = urlsplit(self.path)
        values = parse_qs(url.query, keep_blank_values=True)
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        if body and "form-urlencoded" in self.headers.get("Content-Type", ""):
            values.update(parse_qs(body.decode(), keep_blank_values=True))
        return url.path.rstrip("/"), {key: value[0] for key, value in values.items()}

    def keep(self, number, text):
        folder = os.path.join(self.store, number)
        os.makedirs(folder, exist_ok=True)
        name = f"{time.time_ns()}"
        with open(os.path.join(folder, name + ".txt"), "x", encoding="utf-8") as message:
            message.write(text)
        return name

    def do_POST(self):
        path, values = self.fields()
        if path == "/MofApi/SendSms":
            return self.answer(self.omantel_mof(values))
        if path == "/eapi/submission/send_sms/2/2.0":
            return self.answer(self.bulksms(values))
        self.send_error(404)

    def omantel_mof(self, values):
        number, text = values.get("Number", ""), values.get("Sms", "")
        if self.headers.get("ApiKey") != self.password:
            return "3"
        if not text.strip():
            return "5"
        if len(text) > MAX_LENGTH:
            return "6"
        if not number:
            return "8"
        if not re.fullmatch(r"\d{7,15}", number):
            return "9"
        self.keep(number, text)
        return "1"

    def bulksms(self, values):
        if (values.get("username"), values.get("password")) != (self.user, self.password):
            return "23|invalid credentials|"
        number, text = values.get("msisdn", "").lstrip("+"), values.get("message", "")
        if not re.fullmatch(r"\d{7,15}", number):
            return "24|invalid msisdn|"
        if not text or len(text) > MAX_LENGTH:
            return "24|invalid message length|"
        return "0|IN_PROGRESS|" + self.keep(number, text)


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=8441)
    parser.add_argument("--store", required=True)
    parser.add_argument("--account", required=True, help="user:password")
    parser.add_argument("--cert")
    parser.add_argument("--key")
    args = parser.parse_args()
    Gateway.store = args.store
    Gateway.user, _, Gateway.password = args.account.partition(":")
    server = ThreadingHTTPServer((args.host, args.port), Gateway)
    server.daemon_threads = True
    scheme = "http"
    if args.cert:
        context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
        context.load_cert_chain(args.cert, args.key)
        server.socket = context.wrap_socket(server.socket, server_side=True, do_handshake_on_connect=False)
        scheme = "https"
    print(f"SMS gateway on {scheme}://{args.host}:{args.port}", file=sys.stderr, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
