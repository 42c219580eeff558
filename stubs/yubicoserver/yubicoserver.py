"""Stand-in for the Yubico OTP validation service that stubs/YubicoDotNetClient asks (its URL is
FENRIREX_YUBICO_URL), on loopback over plain HTTP.

GET /wsapi/2.0/verify?id=&otp=&nonce=[&h=] answers key=value lines (otp, nonce, t, sl when valid,
status, and h when signed). It checks the OTP itself against the YubiKeys it was given: a keys
file (--keys, read on each request so a test can add keys) of lines "public-id private-id aes-key"
(modhex, 12 hex digits, 32 hex digits). The OTP's last 32 modhex characters are the token,
decrypted with the key's AES-128 (by the openssl command); its private id and CRC must match,
and its use and session counters must go past the last ones seen for that key, else it is
REPLAYED_OTP. Clients (--clients "id[:base64 key],...") that have a key must sign with HMAC-SHA1
(BAD_SIGNATURE otherwise) and get signed answers; an unknown id gets NO_SUCH_CLIENT.
Usage: yubicoserver.py --port 8089 --keys FILE --clients ID[:KEY],...
"""
import argparse
import base64
import hashlib
import hmac
import subprocess
import sys
import threading
import time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

MODHEX = "cbdefghijklnrtuv"
counters = {}   # public id -> (use counter, session counter) last accepted
counters_lock = threading.Lock()


def read_keys(path):
    keys = {}
    with open(path, encoding="utf-8") as lines:
        for line in lines:
            parts = line.split("#")[0].split()
            if len(parts) == 3:
                keys[parts[0]] = (bytes.fromhex(parts[1]), bytes.fromhex(parts[2]))
    return keys


def decrypt_block(key, block):
    return subprocess.run(["openssl", "enc", "-d", "-aes-128-ecb", "-nopad", "-K", key.hex()],
                          input=block, capture_output=True, check=True).stdout


def crc16(data):
    crc = 0xFFFF
    for byte in data:
        crc ^= byte
        for _ in range(8):
            crc = (crc >> 1) ^ 0x8408 if crc & 1 else crc >> 1
    return crc


def check_otp(otp, keys):
    if not 32 < len(otp) <= 48 or any(c not in MODHEX for c in otp):
        return "BAD_OTP"
    public_id, token = otp[:-32], otp[-32:]
    if public_id not in keys:
        return "BAD_OTP"
    private_id, aes_key = keys[public_id]
    block = bytes(MODHEX.index(token[i]) << 4 | MODHEX.index(token[i + 1]) for i in range(0, 32, 2))
    plain = decrypt_block(aes_key, block)
    if plain[:6] != private_id or crc16(plain) != 0xF0B8:
        return "BAD_OTP"
    seen = (int.from_bytes(plain[6:8], "little"), plain[11])
    with counters_lock:
        if public_id in counters and seen <= counters[public_id]:
            return "REPLAYED_OTP"
        counters[public_id] = seen
    return "OK"


def sign(key, values):
    text = "&".join(f"{k}={values[k]}" for k in sorted(values))
    return base64.b64encode(hmac.new(key, text.encode(), hashlib.sha1).digest()).decode()


class Validation(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    keys_path = None
    clients = {}

    def do_GET(self):
        url = urlsplit(self.path)
        if url.path.rstrip("/") != "/wsapi/2.0/verify":
            return self.send_error(404)
        request = {k: v[0] for k, v in parse_qs(url.query, keep_blank_values=True).items()}
        answer = {k: request[k] for k in ("otp", "nonce") if k in request}
        now = time.time()
        answer["t"] = time.strftime("%Y-%m-%dT%H:%M:%SZ", time.gmtime(now)) + f"{int(now % 1 * 1000):04d}"
        key = self.clients.get(request.get("id"))
        if not all(request.get(k) for k in ("id", "otp", "nonce")):
            answer["status"] = "MISSING_PARAMETER"
        elif request["id"] not in self.clients:
            answer["status"] = "NO_SUCH_CLIENT"
        elif key and "h" in request and request["h"] != sign(key, {k: v for k, v in request.items() if k != "h"}):
            answer["status"] = "BAD_SIGNATURE"
        else:
            answer["status"] = check_otp(request["otp"], read_keys(self.keys_path))
            if answer["status"] == "OK":
                answer["sl"] = "100"
        if key:
            answer["h"] = sign(key, answer)
        body = "".join(f"{k}={v}\r\n" for k, v in answer.items()).encode()
        self.send_response(200)
        self.send_header("Content-Type", "text/plain")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=8089)
    parser.add_argument("--keys", required=True)
    parser.add_argument("--clients", required=True, help="id[:base64 key],...")
    args = parser.parse_args()
    Validation.keys_path = args.keys
    for client in filter(None, args.clients.split(",")):
        client_id, _, key = client.partition(":")
        Validation.clients[client_id] = base64.b64decode(key) if key else None
    server = ThreadingHTTPServer((args.host, args.port), Validation)
    server.daemon_threads = True
    print(f"Yubico validation on http://{args.host}:{args.port}/wsapi/2.0/verify", file=sys.stderr, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
