"""Stand-in for the OpenID Connect identity provider that the desktop agent's browser logon (009,
used by 004's browser tile and password reset) signs users in at; the server's OidcAuthority
setting points at it (http://localhost:PORT: 009's browser takes every address that begins
with http://127.0.0.1 for its redirect address). A sign-in service is not rebuilt: the authorize endpoint signs in the user
named by the client's username (or login_hint) parameter, without a password.

It does the authorization-code flow with PKCE for real:
  GET  /.well-known/openid-configuration   discovery (issuer http://HOST:PORT, the host as asked)
  GET  /.well-known/jwks                   the keys (none: tokens are signed HS256 with a secret of
                                            this run, so clients skip the id_token signature check)
  GET  /authorize                          code flow only; redirects to redirect_uri with a one-time
                                            code and the state, or with error=login_required when
                                            no user is named
  POST /token                              grant_type=authorization_code: checks the code (once,
                                            60 s), client_id, redirect_uri and the S256
                                            code_verifier; answers id_token (with the nonce) and
                                            access_token (JWTs: sub, name, preferred_username, scope)
  GET  /userinfo                           the claims of a Bearer access token it issued
Usage: identityprovider.py --port 8090
"""
import argparse
import base64
import hashlib
import hmac
import json
import secrets
import sys
import threading
import time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlencode, urlsplit

SECRET = secrets.token_bytes(32)
CODES = {}
LOCK = threading.Lock()


def b64url(data):
    return base64.urlsafe_b64encode(data).rstrip(b"=").decode()


def jwt(claims):
    header = b64url(json.dumps({"alg": "HS256", "typ": "JWT"}).encode())
    payload = b64url(json.dumps(claims).encode())
    signature = hmac.new(SECRET, f"{header}.{payload}".encode(), hashlib.sha256).digest()
    return f"{header}.{payload}.{b64url(signature)}"


def claims_of(token):
    try:
        header, payload, signature = token.split(".")
        expected = hmac.new(SECRET, f"{header}.{payload}".encode(), hashlib.sha256).digest()
        if not hmac.compare_digest(b64url(expected), signature):
            return None
        claims = json.loads(base64.urlsafe_b64decode(payload + "=" * (-len(payload) % 4)))
        return claims if claims["exp"] > time.time() else None
    except (ValueError, KeyError):
        return None


class Provider(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def issuer(self):
        # The name the client asked for (localhost or 127.0.0.1) with the port it listens on.
        return f"http://{self.headers.get('Host') or '%s:%d' % self.server.server_address}"

    def answer(self, status, body, headers=()):
        data = json.dumps(body).encode()
        self.send_response(status)
        for name, value in headers:
            self.send_header(name, value)
        self.send_header("Content-Type", "application/json")
        self.send_header("Cache-Control", "no-store")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def redirect(self, uri, params):
        self.send_response(302)
        self.send_header("Location", uri + ("&" if "?" in uri else "?") + urlencode(params))
        self.send_header("Content-Length", "0")
        self.end_headers()

    def do_GET(self):
        url = urlsplit(self.path)
        query = {k: v[0] for k, v in parse_qs(url.query).items()}
        issuer = self.issuer()
        if url.path == "/.well-known/openid-configuration":
            return self.answer(200, {
                "issuer": issuer,
                "authorization_endpoint": issuer + "/authorize",
                "token_endpoint": issuer + "/token",
                "userinfo_endpoint": issuer + "/userinfo",
                "jwks_uri": issuer + "/.well-known/jwks",
                "response_types_supported": ["code"],
                "grant_types_supported": ["authorization_code"],
                "subject_types_supported": ["public"],
                "id_token_signing_alg_values_supported": ["HS256"],
                "code_challenge_methods_supported": ["S256"],
                "scopes_supported": ["openid", "profile", "rest_api_external"],
            })
        if url.path == "/.well-known/jwks":
            return self.answer(200, {"keys": []})
        if url.path == "/authorize":
            return self.authorize(query)
        if url.path == "/userinfo":
            token = self.headers.get("Authorization", "")
            claims = claims_of(token[7:]) if token.startswith("Bearer ") else None
            if claims is None:
                return self.answer(401, {"error": "invalid_token"}, [("WWW-Authenticate", "Bearer")])
            return self.answer(200, {k: claims[k] for k in ("sub", "name", "preferred_username")})
        self.answer(404, {"error": "not_found"})

    def authorize(self, query):
        redirect_uri, client_id = query.get("redirect_uri"), query.get("client_id")
        if not redirect_uri or not client_id:
            return self.answer(400, {"error": "invalid_request", "error_description": "client_id and redirect_uri are required"})
        state = {"state": query["state"]} if "state" in query else {}
        if query.get("response_type") != "code" or query.get("code_challenge_method") != "S256" or not query.get("code_challenge"):
            return self.redirect(redirect_uri, {"error": "invalid_request", **state})
        user = query.get("username") or query.get("login_hint")
        if not user:
            return self.redirect(redirect_uri, {"error": "login_required", **state})
        code = secrets.token_urlsafe(24)
        with LOCK:
            CODES[code] = {"client_id": client_id, "redirect_uri": redirect_uri, "user": user,
                           "challenge": query["code_challenge"], "nonce": query.get("nonce"),
                           "scope": query.get("scope", "openid"), "expires": time.time() + 60}
        self.redirect(redirect_uri, {"code": code, **state})

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0)).decode()
        if urlsplit(self.path).path != "/token":
            return self.answer(404, {"error": "not_found"})
        form = {k: v[0] for k, v in parse_qs(body).items()}
        if form.get("grant_type") != "authorization_code":
            return self.answer(400, {"error": "unsupported_grant_type"})
        with LOCK:
            grant = CODES.pop(form.get("code", ""), None)
        verifier = form.get("code_verifier", "")
        if (grant is None or grant["expires"] < time.time() or grant["client_id"] != form.get("client_id")
                or grant["redirect_uri"] != form.get("redirect_uri")
                or b64url(hashlib.sha256(verifier.encode()).digest()) != grant["challenge"]):
            return self.answer(400, {"error": "invalid_grant"})
        now = int(time.time())
        claims = {"iss": self.issuer(), "sub": grant["user"], "name": grant["user"],
                  "preferred_username": grant["user"], "iat": now, "exp": now + 3600}
        id_claims = dict(claims, aud=grant["client_id"], **({"nonce": grant["nonce"]} if grant["nonce"] else {}))
        access_claims = dict(claims, aud="rest_api_external", client_id=grant["client_id"], scope=grant["scope"])
        self.answer(200, {"access_token": jwt(access_claims), "id_token": jwt(id_claims),
                          "token_type": "Bearer", "expires_in": 3600, "scope": grant["scope"]})

    def log_message(self, format, *args):
        print(f"{self.address_string()} {format % args}", file=sys.stderr, flush=True)


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=8090)
    args = parser.parse_args()
    server = ThreadingHTTPServer((args.host, args.port), Provider)
    server.daemon_threads = True
    print(f"identity provider on http://{args.host}:{args.port}", file=sys.stderr, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
