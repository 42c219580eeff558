"""Stand-in for the licensing API (https://licencing.fenrirex.example/api) that 010_FenrirexCore's
Licensing.LicenceManager calls; the run's hosts file points that name here, over HTTPS.

It holds no licences and always refuses, in the forms LicenceManager reads:
  POST /api/licence/activation, /api/licence/usage, /api/licence/trial/v4   403 Forbidden
  GET  /api/licence/getupgrade/{code}, /api/licence/{code}                  404 Not Found
Only the connection test that HttpUtil.TestConnection makes (GET /api/licence/test/) is answered
"true": the service is reachable; it grants nothing.
Usage: licensingapi.py --port 443 --cert tls.crt --key tls.key
"""
import argparse
import json
import ssl
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

REFUSED = {"/api/licence/activation", "/api/licence/usage", "/api/licence/trial/v4"}


class Licensing(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def answer(self, status, body):
        self.send_response(status)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        path = self.path.split("?")[0].rstrip("/")
        if path == "/api/licence/test":
            return self.answer(200, b"true")
        self.answer(404, json.dumps({"message": "No licence is held for this code."}).encode())

    def do_POST(self):
        self.rfile.read(int(self.headers.get("Content-Length") or 0))
        if self.path.rstrip("/") in REFUSED:
            return self.answer(403, json.dumps({"message": "The licensing service refuses this request."}).encode())
        self.answer(404, b"{}")


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=443)
    parser.add_argument("--cert", required=True)
    parser.add_argument("--key", required=True)
    args = parser.parse_args()
    server = ThreadingHTTPServer((args.host, args.port), Licensing)
    server.daemon_threads = True
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(args.cert, args.key)
    server.socket = context.wrap_socket(server.socket, server_side=True, do_handshake_on_connect=False)
    print(f"licensing API on https://{args.host}:{args.port}", file=sys.stderr, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
