#!/usr/bin/env bash
# Starts and stops the older desktop agent service (023) under mono-service, after doing the
# installer's and the group policy's part on this machine:
# - its ProgramFolder (offline caches) and LoggingFolder under $FENRIREX_RUN/windla;
# - its certificate "Fenrirex Desktop Logon Agent Cert" in Mono's machine store (tools/certificate.sh);
# - the policy that points it at the web service on this machine, whose web API it reads users and
#   settings from (FenrirexServerNames localhost, FenrirexServerPort $FENRIREX_HTTPS_PORT, 8444 by
#   default, as tools/web.sh serves it), unless FenrirexServerNames is set already. Other policy
#   values are left as they are set: UseLegacyFenrirexServers 1 has it read a legacy server's
#   blobs from the directory itself.
#   023_FenrirexWinDLAService/windla.sh start|stop
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
lock="$FENRIREX_RUN/windla/service.lock"
case "${1:-}" in
start)
  mkdir -p "$FENRIREX_RUN/windla/logs"
  tools/certificate.sh "Fenrirex Desktop Logon Agent Cert" >/dev/null
  csharp -e "var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Fenrirex\\WinDLA\");
    settings.SetValue(\"ProgramFolder\", \"$FENRIREX_RUN/windla/\"); settings.SetValue(\"LoggingFolder\", \"$FENRIREX_RUN/windla/logs\"); settings.SetValue(\"LoggingEnabled\", 1); settings.Close();
    var policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Policies\\Fenrirex\\WinDLA\");
    if (policy.GetValue(\"FenrirexServerNames\") == null) { policy.SetValue(\"FenrirexServerNames\", \"localhost\"); policy.SetValue(\"FenrirexServerPort\", \"${FENRIREX_HTTPS_PORT:-8444}\"); }
    policy.Close();"
  mono-service -l:"$lock" -d:"$PWD/023_FenrirexWinDLAService/src/bin/Debug/net48" FenrirexWinDLAService.exe
  ;;
stop)
  if [ -f "$lock" ]; then
    pid=$(cat "$lock")
    kill "$pid" 2>/dev/null || true
    for _ in $(seq 100); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
    # A service that has not ended by then may still hold its port open without answering.
    if kill -9 "$pid" 2>/dev/null; then for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done; fi
  fi
  ;;
*)
  echo "usage: $0 start|stop" >&2
  exit 2
  ;;
esac
