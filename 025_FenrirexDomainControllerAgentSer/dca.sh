#!/usr/bin/env bash
# Starts the domain-controller agent (025) as the console program its Generic Host makes it here,
# after doing the installer's part on this machine:
# - the folder of its pipe, /DomainControllerAgent (ServiceWire's pipe names are socket paths on Mono);
# - its LoggingFolder $FENRIREX_RUN/dca/logs, logging on (settings key);
# - Windows' sc for /Install and /Uninstall: the stand-in stubs/sc, first on PATH.
# The agent runs on the domain controller. This machine is the one tools/directory.sh serves the
# domain from, so the agent runs where the machine is named as that controller
# (dc1.$FENRIREX_AD_DOMAIN) in its DNS domain: tools/domain.sh. As root.
#   025_FenrirexDomainControllerAgentSer/dca.sh [/Install | /Uninstall]   (runs until stopped: Ctrl+C or kill)
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
mkdir -p /DomainControllerAgent "$FENRIREX_RUN/dca/logs"
export PATH="$PWD/stubs/sc:$PATH"
csharp -e "var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Fenrirex\\Domain Controller Agent\");
  settings.SetValue(\"LoggingFolder\", \"$FENRIREX_RUN/dca/logs\"); settings.SetValue(\"LoggingEnabled\", 1); settings.Close();"
exec tools/domain.sh mono 025_FenrirexDomainControllerAgentSer/src/bin/Debug/net48/DomainControllerAgentService.exe "$@"
