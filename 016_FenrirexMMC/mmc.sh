#!/usr/bin/env bash
# Opens the management console (stubs/ManagementConsole) with the Fenrirex snap-in, after doing the
# installer's part in Mono's registry: ProgramFolder names the snap-in's folder, where the letter
# templates and dictionary.txt are. The directory is the one tools/directory.sh runs. Without an X
# display it runs under xvfb-run.
#   016_FenrirexMMC/mmc.sh
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
[ ! -f tools/directory.env ] || source tools/directory.env
bin="$PWD/016_FenrirexMMC/src/bin/Debug/net48"
csharp -e "var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Fenrirex\\Authentication Server\");
  settings.SetValue(\"ProgramFolder\", \"$bin/\"); settings.Close();"
cd "$bin"
run=(mono ManagementConsole.exe FenrirexMMC.dll Fenrirex.MMC.FenrirexServerSnapIn)
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a "${run[@]}"; else exec "${run[@]}"; fi
