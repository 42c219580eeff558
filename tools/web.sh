#!/usr/bin/env bash
# The stand-in for IIS: fastcgi-mono-server4 runs the ASP.NET sites listed in tools/web.apps (or
# in the file named by FENRIREX_WEB_APPS), and nginx serves them on loopback, HTTP on
# FENRIREX_HTTP_PORT (8080) and HTTPS on FENRIREX_HTTPS_PORT (8444) with a self-signed certificate.
# Config, certificate, pids and logs go to $FENRIREX_RUN/web. The start does the installer's part
# (tools/install.sh) and runs the sites as the machine the directory holds (tools/domain.sh; as root).
#   tools/web.sh start | stop
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
[ ! -f tools/directory.env ] || source tools/directory.env   # where the sign-in stand-in (stubs/WindowsSignIn) finds the directory
web="$FENRIREX_RUN/web"
http_port="${FENRIREX_HTTP_PORT:-8080}"
https_port="${FENRIREX_HTTPS_PORT:-8444}"
fastcgi_port="${FENRIREX_FASTCGI_PORT:-9001}"
apps_file="${FENRIREX_WEB_APPS:-tools/web.apps}"

stop() {
  for name in nginx fastcgi; do
    if [ -f "$web/$name.pid" ]; then
      pid="$(cat "$web/$name.pid")"
      if grep -qa -e nginx -e fastcgi-mono "/proc/$pid/cmdline" 2>/dev/null; then   # still ours
        kill "$pid"
        for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
        # A Mono server that has not ended by then may hold its port open without answering.
        [ "$name" = nginx ] || if kill -9 "$pid" 2>/dev/null; then for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done; fi
      fi
      rm -f "$web/$name.pid"
    fi
  done
}

start() {
  stop
  mkdir -p "$web/temp"
  apps=()
  while read -r vpath folder _; do
    case "$vpath" in ''|'#'*) continue ;; esac
    case "$folder" in /*) ;; *) folder="$PWD/$folder" ;; esac
    if [ -f "$folder/Web.config" ]; then apps+=("$vpath:$folder"); else echo "web.sh: skipping $vpath ($folder has no Web.config)" >&2; fi
  done < "$apps_file"
  [ ${#apps[@]} -gt 0 ] || { echo "web.sh: no site to serve in $apps_file" >&2; exit 1; }
  [ -f "$web/cert.pem" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost \
    -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" -keyout "$web/key.pem" -out "$web/cert.pem" 2>/dev/null
  trust_certificate "$web/cert.pem"
  sed -e "s|@WEB@|$web|g" -e "s|@HTTP_PORT@|$http_port|g" -e "s|@HTTPS_PORT@|$https_port|g" \
    -e "s|@FASTCGI_PORT@|$fastcgi_port|g" tools/nginx.conf.template > "$web/nginx.conf"
  tools/install.sh
  (IFS=,; TMPDIR="$web/temp" nohup tools/domain.sh fastcgi-mono-server4 --applications="${apps[*]}" --socket="tcp:127.0.0.1:$fastcgi_port" \
    --logfile="$web/fastcgi.log" --loglevels=Standard > "$web/fastcgi.out" 2>&1 & echo $! > "$web/fastcgi.pid")
  nginx -q -p "$web" -c "$web/nginx.conf" -e "$web/nginx-error.log" || { stop; exit 1; }
  for _ in $(seq 100); do
    [ -s "$web/nginx.pid" ] && ss -ltn | grep -q "127.0.0.1:$fastcgi_port " && break
    sleep 0.1
  done
  echo "web.sh: serving ${apps[*]} on http://127.0.0.1:$http_port and https://127.0.0.1:$https_port"
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: tools/web.sh start|stop" >&2; exit 2 ;;
esac
