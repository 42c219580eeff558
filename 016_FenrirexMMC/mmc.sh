#!/usr/bin/env bash
# Opens the management console (stubs/ManagementConsole) with the Fenrirex snap-in, after doing the
# installer's part (tools/install.sh: ProgramFolder holds the letter templates and dictionary.txt).
# The directory is the one tools/directory.sh runs; the console runs as the machine the directory
# holds (tools/domain.sh; as root), so its directory set-up puts this server in the servers group.
# Without an X display it runs under xvfb-run.
#   016_FenrirexMMC/mmc.sh
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
[ ! -f tools/directory.env ] || source tools/directory.env
tools/install.sh
domain="$PWD/tools/domain.sh"
cd 016_FenrirexMMC/src/bin/Debug/net48
run=(mono ManagementConsole.exe FenrirexMMC.dll Fenrirex.MMC.FenrirexServerSnapIn)
if [ -z "${DISPLAY:-}" ]; then run=(xvfb-run -a "${run[@]}"); fi
exec "$domain" "${run[@]}"
