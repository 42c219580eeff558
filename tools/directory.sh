#!/usr/bin/env bash
# The Active Directory stand-in: a Samba AD domain controller for the domain that tools/directory.env
# names, provisioned once into $FENRIREX_RUN/directory and run on loopback (LDAP 389, LDAPS 636,
# global catalog 3268), with simple binds allowed and only the ldap, cldap and kdc services.
#   start   provisions the domain where it is missing (or was made with other settings), starts it,
#           waits until it answers, and makes the server certificate (tools/certificate.sh)
#   stop    stops it
#   status  says whether it runs (exit 0) or not (exit 3)
# LDAPS presents a certificate for the name "localhost", which the script adds to the current user's
# Mono (BTLS) trust store. Samba runs as root only.
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
source tools/directory.env
dir="$FENRIREX_RUN/directory"
dc="$dir/dc"
conf="$dc/etc/smb.conf"
pidfile="$dc/run/samba.pid"
settings="$FENRIREX_AD_DOMAIN $FENRIREX_AD_NETBIOS $FENRIREX_LDAP_PASSWORD"

running() { [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null && grep -qa samba "/proc/$(cat "$pidfile")/cmdline"; }
answers() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

provision() {
  rm -rf "$dc"
  mkdir -p "$dc"
  samba-tool domain provision --quiet --server-role=dc --dns-backend=NONE --use-rfc2307 \
    --realm="${FENRIREX_AD_DOMAIN^^}" --domain="$FENRIREX_AD_NETBIOS" --host-name=dc1 \
    --adminpass="$FENRIREX_LDAP_PASSWORD" --targetdir="$dc" >"$dir/provision.log" 2>&1 \
    || { cat "$dir/provision.log" >&2; exit 1; }
  mkdir -p "$dc/run" "$dc/log"
  cat >"$conf" <<EOF
[global]
	netbios name = DC1
	workgroup = $FENRIREX_AD_NETBIOS
	realm = ${FENRIREX_AD_DOMAIN^^}
	server role = active directory domain controller
	server services = ldap, cldap, kdc
	interfaces = lo
	bind interfaces only = yes
	ldap server require strong auth = no
	tls enabled = yes
	tls keyfile = $dir/tls/key.pem
	tls certfile = $dir/tls/cert.pem
	tls cafile =
	private dir = $dc/private
	lock directory = $dc
	state directory = $dc/state
	cache directory = $dc/cache
	pid directory = $dc/run
	binddns dir = $dc/bind-dns
	log file = $dc/log/samba.log
	logging = file
	idmap_ldb:use rfc2307 = yes
EOF
  # Passwords may be changed right after they are set (the tests reset, then change them).
  samba-tool domain passwordsettings set --min-pwd-age=0 -s "$conf" -H "$dc/private/sam.ldb" >>"$dir/provision.log" 2>&1
  echo "$settings" >"$dir/provisioned"
}

case "${1:-}" in
start)
  if running; then exit 0; fi
  command -v samba >/dev/null || { echo "directory.sh: Samba is missing (Debian: samba samba-ad-dc)" >&2; exit 1; }
  [ "$(id -u)" -eq 0 ] || { echo "directory.sh: Samba's domain controller runs as root only" >&2; exit 1; }
  mkdir -p "$dir/tls"
  if [ ! -f "$dir/tls/cert.pem" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/O=Fenrirex directory/CN=localhost" \
      -addext "subjectAltName=DNS:localhost" -keyout "$dir/tls/key.pem" -out "$dir/tls/cert.pem" 2>/dev/null
    chmod 600 "$dir/tls/key.pem"
  fi
  trust_certificate "$dir/tls/cert.pem"
  if [ "$(cat "$dir/provisioned" 2>/dev/null)" != "$settings" ]; then provision; fi
  samba -s "$conf" -D
  for i in $(seq 300); do
    if answers 389 && answers 636 && answers 3268; then break; fi
    # Samba writes its pid file a moment after it forks.
    [ "$i" -lt 50 ] || running || { echo "directory.sh: Samba did not start; see $dc/log/samba.log" >&2; exit 1; }
    sleep 0.1
  done
  answers 3268 || { echo "directory.sh: Samba does not answer on 389/636/3268; see $dc/log/samba.log" >&2; exit 1; }
  echo "server certificate: $(tools/certificate.sh)"
  ;;
stop)
  if running; then
    pid=$(cat "$pidfile")
    kill "$pid"
    for _ in $(seq 100); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
  fi
  rm -f "$pidfile"
  ;;
status)
  if running; then echo "running (pid $(cat "$pidfile")): ldap://$FENRIREX_LDAP_SERVER, domain $FENRIREX_AD_DOMAIN"; else echo "stopped"; exit 3; fi
  ;;
*)
  echo "usage: $0 start|stop|status" >&2
  exit 2
  ;;
esac
