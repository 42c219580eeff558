# The settings every start and test run shares; sourced by tools/*.sh.
# Scratch state (event log, logs, servers) lives in .run/ under the checkout.
export FENRIREX_RUN="${FENRIREX_RUN:-$PWD/.run}"
mkdir -p "$FENRIREX_RUN/eventlog"
export MONO_EVENTLOG_TYPE="local:$FENRIREX_RUN/eventlog"
# Mono's machine registry (HKLM) kept in the checkout, not in /etc/mono/registry; HKCU stays in the
# user's ~/.mono/registry (MONO_REGISTRY_PATH moves LocalMachine only).
export MONO_REGISTRY_PATH="$FENRIREX_RUN/registry"
export MONO_IOMAP=all
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
# Outside servers' stand-ins (tools/servers.sh): ports, and where they keep what they receive.
export FENRIREX_SMTP_PORT=2525 FENRIREX_MAIL_DIR="$FENRIREX_RUN/mail"
export FENRIREX_SMS_PORT=8441 FENRIREX_SMS_DIR="$FENRIREX_RUN/sms" FENRIREX_SMS_ACCOUNT="fenrirex:sms-secret"
export FENRIREX_PUSH_PORT=8443 FENRIREX_PUSH_HOST="127.0.0.1:8443"
export FENRIREX_YUBICO_PORT=8089 FENRIREX_YUBICO_URL="http://127.0.0.1:8089/wsapi/2.0/verify"
export FENRIREX_OIDC_PORT=8090
export FENRIREX_YUBICO_KEYS="$FENRIREX_RUN/yubikeys.txt" FENRIREX_YUBICO_CLIENTS="YOUR_YUBICO_CLIENT_ID"
export no_proxy="${no_proxy:+$no_proxy,}127.0.0.1,localhost,licencing.fenrirex.example,licencing.vendor.example,bulksms.vsms.net,www.bulksms.co.uk,usa.bulksms.com,bulksms.2way.co.za"
source "$(dirname "${BASH_SOURCE[0]}")/directory.env"
# Trusts a certificate ($1) as a real server's would be, in the current user's Mono (BTLS) trust
# store. Each checkout's certificate has the same subject hash: keep the others', take the first free .N.
trust_certificate() {
  local trust="${XDG_CONFIG_HOME:-${HOME:-~}/.config}/.mono/new-certs/Trust" hash n=0
  mkdir -p "$trust"
  hash=$(openssl x509 -hash -noout -in "$1")
  until [ ! -f "$trust/$hash.$n" ] || cmp -s "$1" "$trust/$hash.$n"; do n=$((n+1)); done
  cp "$1" "$trust/$hash.$n"
}
