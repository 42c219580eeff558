#!/usr/bin/env bash
# Starts the desktop agent service (002) as the console program its Sub Main makes it here, after
# doing the installer's and the group policy's part on this machine:
# - the folder of its pipes, /Fenrirex/Service (ServiceWire's pipe names are socket paths on Mono);
# - the two credential providers registered in Mono's registry (the service opens each pipe only
#   for a registered provider), its ProgramFolder (offline cache) and LoggingFolder under
#   $FENRIREX_RUN/wda;
# - its certificate "Windows Desktop Agent Cert" in Mono's machine store (tools/certificate.sh);
# - the policy that points it at the web service on this machine (FenrirexServerNames localhost,
#   FenrirexServerPort $FENRIREX_HTTPS_PORT, 8444 by default, as tools/web.sh serves it), unless
#   FenrirexServerNames is set already. Other policy values are left as they are set.
# It runs as a workstation of the directory's domain (tools/domain.sh), where Mono's computer domain
# is the directory's, so that a domain SID's lookup in the directory (008 GetNameFromSid) finds it.
#   002_FenrirexWDAService/wda.sh        (runs until stopped: Ctrl+C or kill)
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
mkdir -p /Fenrirex/Service "$FENRIREX_RUN/wda/logs"
tools/certificate.sh "Windows Desktop Agent Cert" >/dev/null
csharp -e "var providers = @\"SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Authentication\\Credential Providers\\\";
  Microsoft.Win32.Registry.LocalMachine.CreateSubKey(providers + \"{00006d49-0000-0000-b090-00006b0b0000}\").SetValue(\"\", \"Fenrirex Credential Provider\");
  Microsoft.Win32.Registry.LocalMachine.CreateSubKey(providers + \"{00005c42-0000-0000-a080-00005a0a0000}\").SetValue(\"\", \"Fenrirex FIDO Credential Provider\");
  var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Fenrirex\\Windows Desktop Agent\");
  settings.SetValue(\"ProgramFolder\", \"$FENRIREX_RUN/wda/\"); settings.SetValue(\"LoggingFolder\", \"$FENRIREX_RUN/wda/logs\"); settings.SetValue(\"LoggingEnabled\", 1); settings.Close();
  var policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Policies\\Fenrirex\\Windows Desktop Agent\");
  if (policy.GetValue(\"FenrirexServerNames\") == null) { policy.SetValue(\"FenrirexServerNames\", \"localhost\"); policy.SetValue(\"FenrirexServerPort\", \"${FENRIREX_HTTPS_PORT:-8444}\"); }
  policy.Close();"
exec tools/domain.sh mono 002_FenrirexWDAService/src/bin/Debug/net48/FenrirexWDAService.exe "$@"
