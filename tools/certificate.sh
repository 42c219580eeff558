#!/usr/bin/env bash
# Makes the Authentication Server's certificate where Mono's LocalMachine\My store holds none, as an
# installer would: self-signed, RSA 2048, key usage digital signature and key encipherment, subject
# "CN=Fenrirex Authentication Server", added with Mono's certmgr and its private key imported into
# Mono's machine key store (the key then loads as RSACryptoServiceProvider). Prints its thumbprint,
# which the directory set-up keeps in the global settings, and writes it to
# $FENRIREX_RUN/server-certificate.thumbprint. With a subject as its argument it makes that
# certificate instead (e.g. an agent's "Windows Desktop Agent Cert") and writes no thumbprint file.
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
subject="${1:-Fenrirex Authentication Server}"

find_thumbprint() {   # the first certificate of that subject in LocalMachine\My whose private key loads
  local x509=System.Security.Cryptography.X509Certificates
  csharp -e "var store = new $x509.X509Store($x509.StoreName.My, $x509.StoreLocation.LocalMachine);
    store.Open($x509.OpenFlags.ReadOnly);
    foreach (var c in store.Certificates) if (c.Subject == \"CN=$subject\" && c.HasPrivateKey) { print(c.Thumbprint); break; }"
}

thumbprint=$(find_thumbprint)
if [ -z "$thumbprint" ]; then
  tmp=$(mktemp -d)
  trap 'rm -rf "$tmp"' EXIT
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=$subject" \
    -addext "keyUsage=critical,digitalSignature,keyEncipherment" -keyout "$tmp/key.pem" -out "$tmp/cert.pem" 2>/dev/null
  openssl x509 -in "$tmp/cert.pem" -outform DER -out "$tmp/cert.cer"
  # Mono reads PKCS#12 files protected the older way only (SHA1, 3DES).
  openssl pkcs12 -export -in "$tmp/cert.pem" -inkey "$tmp/key.pem" -passout pass:fenrirex \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out "$tmp/cert.pfx"
  certmgr -add -c -m My "$tmp/cert.cer" >/dev/null
  certmgr -importKey -c -m -p fenrirex My "$tmp/cert.pfx" >/dev/null
  thumbprint=$(find_thumbprint)
  [ -n "$thumbprint" ] || { echo "certificate.sh: the certificate's private key does not load from Mono's store" >&2; exit 1; }
fi
mkdir -p "$FENRIREX_RUN"
[ $# -gt 0 ] || echo "$thumbprint" >"$FENRIREX_RUN/server-certificate.thumbprint"
echo "$thumbprint"
