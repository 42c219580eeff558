#!/usr/bin/env bash
# Starts the server service (012) under mono-service, in the background (its lock file
# $FENRIREX_RUN/012.lock holds its pid), after doing the installer's part (tools/install.sh). It runs
# as a member server of the directory's domain (tools/domain.sh): as dc1.$FENRIREX_AD_DOMAIN, the
# computer the console's directory set-up puts in the servers group, so that it can be the primary
# server. As root (it makes /Fenrirex/Service for its channels' sockets).
#   012_FenrirexWindowsService/service.sh        (stop: kill $(cat .run/012.lock))
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
tools/install.sh
exec tools/domain.sh mono-service -l:"$FENRIREX_RUN/012.lock" -d:012_FenrirexWindowsService/src/bin/Debug/net48 FenrirexWindowsService.exe "$@"
