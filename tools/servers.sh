#!/usr/bin/env bash
# Starts (start) or stops (stop) the stand-ins for the outside servers, on loopback, in the background:
# SMTP mail server, SMS gateway, push relay, Yubico validation and, when run as root, the licensing API
# and the BulkSMS gateway, whose fixed host names this script then points at 127.0.0.1 in /etc/hosts.
# Pids and logs go to $FENRIREX_RUN/servers; what the servers receive goes where tools/env.sh says.
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
dir="$FENRIREX_RUN/servers"
py=/usr/bin/python3; [ -x "$py" ] || py=python3   # Debian's python, which holds python3-aiosmtpd
mark="# fenrirex stand-ins"
names="licencing.fenrirex.example licencing.vendor.example bulksms.vsms.net www.bulksms.co.uk usa.bulksms.com bulksms.2way.co.za"
mail_dir="${FENRIREX_MAIL_DIR:-$FENRIREX_RUN/mail}"
sms_dir="${FENRIREX_SMS_DIR:-$FENRIREX_RUN/sms}"
sms_account="${FENRIREX_SMS_ACCOUNT:-fenrirex:sms-secret}"
yubico_keys="${FENRIREX_YUBICO_KEYS:-$FENRIREX_RUN/yubikeys.txt}"
yubico_clients="${FENRIREX_YUBICO_CLIENTS:-YOUR_YUBICO_CLIENT_ID}"

run() {   # run NAME PORT SCRIPT ARGS...: start one server in the background and note its pid
  local name=$1 port=$2; shift 2
  "$py" "$@" --port "$port" >"$dir/$name.log" 2>&1 &
  echo $! >"$dir/$name.pid"
}

ours() { grep -qa "stubs/" "/proc/$1/cmdline" 2>/dev/null; }   # a pid from a pid file is still one of ours

hosts_without_mark() { grep -v -- "$mark" /etc/hosts || true; }

case "${1:-}" in
start)
  "$0" stop
  mkdir -p "$dir" "$mail_dir" "$sms_dir"
  touch "$yubico_keys"
  # Mono matches a URL's IP address against the DNS names only, so 127.0.0.1 is one of them too.
  if ! openssl x509 -noout -ext subjectAltName -in "$dir/tls.crt" 2>/dev/null | grep -q "DNS:127.0.0.1"; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost" \
      -addext "subjectAltName=DNS:localhost,IP:127.0.0.1,DNS:127.0.0.1$(printf ',DNS:%s' $names)" -keyout "$dir/tls.key" -out "$dir/tls.crt" 2>/dev/null
  fi
  trust_certificate "$dir/tls.crt"
  tls=(--cert "$dir/tls.crt" --key "$dir/tls.key")
  run mailserver "${FENRIREX_SMTP_PORT:-2525}" stubs/mailserver/mailserver.py --store "$mail_dir"
  run smsgateway "${FENRIREX_SMS_PORT:-8441}" stubs/smsgateway/smsgateway.py --store "$sms_dir" --account "$sms_account" "${tls[@]}"
  run pushrelay "${FENRIREX_PUSH_PORT:-8443}" stubs/pushrelay/pushrelay.py "${tls[@]}"
  run yubicoserver "${FENRIREX_YUBICO_PORT:-8089}" stubs/yubicoserver/yubicoserver.py --keys "$yubico_keys" --clients "$yubico_clients"
  run identityprovider "${FENRIREX_OIDC_PORT:-8090}" stubs/identityprovider/identityprovider.py
  if [ "$(id -u)" -eq 0 ]; then
    { hosts_without_mark; echo "127.0.0.1 $names $mark"; } >"$dir/hosts"
    cat "$dir/hosts" >/etc/hosts
    run licensingapi 443 stubs/licensingapi/licensingapi.py "${tls[@]}"
    run smsgateway-http 80 stubs/smsgateway/smsgateway.py --store "$sms_dir" --account "$sms_account"
  else
    echo "servers.sh: not root, so the licensing API and the BulkSMS gateway (fixed host names) are not started" >&2
  fi
  for pidfile in "$dir"/*.pid; do   # each server writes "... on URL" to its log once it listens
    log="${pidfile%.pid}.log"
    until grep -qs " on " "$log"; do
      kill -0 "$(cat "$pidfile")" 2>/dev/null || { echo "servers.sh: $(basename "$log" .log) did not start; see $log" >&2; exit 1; }
      sleep 0.1
    done
  done
  ;;
stop)
  for pidfile in "$dir"/*.pid; do
    [ -f "$pidfile" ] || continue
    pid=$(cat "$pidfile")
    if ours "$pid"; then
      kill "$pid"
      while ours "$pid"; do sleep 0.1; done
    fi
    rm -f "$pidfile"
  done
  if [ "$(id -u)" -eq 0 ] && grep -q -- "$mark" /etc/hosts; then
    mkdir -p "$dir"
    hosts_without_mark >"$dir/hosts"
    cat "$dir/hosts" >/etc/hosts
  fi
  ;;
*)
  echo "usage: tools/servers.sh start|stop" >&2
  exit 2
  ;;
esac
