"""Stand-in for the push relay (the cloud connection point) that 006_Fenrirex's Push.PushServer
talks to, on loopback over HTTPS.

It holds each message by domain, message id and name, as PushServer's URLs address them:
  PUT  /api/cache/{domain}/{id}/{name}            stores the body (ping, update, pushauthorise,
                                                  pushvalues from the server; pingresponse,
                                                  updateresponse, pushauthoriseresponse, pushconfirm
                                                  from the phone); a new {name} drops a stale
                                                  {name}response
  GET  /api/cache/{domain}/{id}/{name}[/wait/N]   hands the body over once, waiting up to N seconds
                                                  (without /wait: up to --wait seconds) for it; 408
                                                  when the wait runs out, 404 when N is 0 and nothing
                                                  is there
  POST /api/notifications/requests                takes a notification (JSON with "tags") and queues
                                                  it for each tag, as the phone push service would
  GET  /api/notifications/{tag}[/wait/N]          the phone's side of that push service: hands over
                                                  the oldest queued notification for the tag
The payloads are encrypted by the code and are stored and forwarded as they are. It knows no
locations (GET /api/location/... answers 404, which the code treats as no location).
Usage: pushrelay.py --port 8443 --cert tls.crt --key tls.key
"""
import argparse
import json
import re
import ssl
import sys
import threading
import time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

CACHE = re.compile(r"/api/cache/([^/]+)/([^/]+)/([^/]+)(?:/wait/(\d+))?/?")
INBOX = re.compile(r"/api/notifications/([^/]+)(?:/wait/(\d+))?/?")

cache = {}      # (domain, id, name) -> body
inboxes = {}    # tag -> [notification, ...]
changed = threading.Condition()


def take(items, key, wait):
    """Removes and returns items[key] (a body, or the oldest entry of a queue), waiting up to
    wait seconds for it; None when there is none."""
    deadline = time.monotonic() + wait
    with changed:
        while items.get(key) in (None, []):
            left = deadline - time.monotonic()
            if left <= 0:
                return None
            changed.wait(left)
        value = items[key]
        if isinstance(value, list):
            return value.pop(0)
        return items.pop(key)


class Relay(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    default_wait = 300

    def body(self):
        return self.rfile.read(int(self.headers.get("Content-Length") or 0))

    def answer(self, status, body=b"", kind="application/json"):
        self.send_response(status)
        self.send_header("Content-Type", kind)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def handed(self, value, wait):
        if value is not None:
            self.answer(200, value)
        else:
            self.answer(404 if wait == 0 else 408, b'{"message":"nothing arrived"}')

    def do_PUT(self):
        match = CACHE.fullmatch(self.path)
        if not match or match.group(4):
            return self.answer(404)
        domain, message_id, name = match.group(1, 2, 3)
        data = self.body()
        with changed:
            cache[(domain, message_id, name)] = data
            cache.pop((domain, message_id, name + "response"), None)
            changed.notify_all()
        self.answer(200)

    def do_GET(self):
        match = CACHE.fullmatch(self.path)
        if match:
            wait = int(match.group(4)) if match.group(4) else self.default_wait
            return self.handed(take(cache, match.group(1, 2, 3), wait), wait)
        match = INBOX.fullmatch(self.path)
        if match and match.group(1) != "requests":
            wait = int(match.group(2) or 0)
            notification = take(inboxes, match.group(1), wait)
            return self.handed(None if notification is None else json.dumps(notification).encode(), wait)
        self.answer(404)

    def do_POST(self):
        if self.path.rstrip("/") != "/api/notifications/requests":
            return self.answer(404)
        try:
            notification = json.loads(self.body())
            tags = notification["tags"]
            if not isinstance(tags, list) or not all(isinstance(t, str) and t for t in tags):
                raise ValueError("tags must be a list of device tags")
        except (ValueError, KeyError, TypeError) as error:
            return self.answer(400, json.dumps({"message": str(error)}).encode())
        notification["accessKey"] = self.headers.get("access-key", "")
        with changed:
            for tag in tags:
                inboxes.setdefault(tag, []).append(notification)
            changed.notify_all()
        self.answer(200, json.dumps({"queued": len(tags)}).encode())


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=8443)
    parser.add_argument("--cert", required=True)
    parser.add_argument("--key", required=True)
    parser.add_argument("--wait", type=int, default=Relay.default_wait, help="longest hold of a GET without /wait/N")
    args = parser.parse_args()
    Relay.default_wait = args.wait
    server = ThreadingHTTPServer((args.host, args.port), Relay)
    server.daemon_threads = True
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(args.cert, args.key)
    server.socket = context.wrap_socket(server.socket, server_side=True, do_handshake_on_connect=False)
    print(f"push relay on https://{args.host}:{args.port}", file=sys.stderr, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
