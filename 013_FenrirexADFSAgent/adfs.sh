#!/usr/bin/env bash
# Runs one AD FS sign-in through the adapter (013) in the AD FS stand-in
# (stubs/AdfsAuthentication/Example), after doing the installer's and the group policy's part in
# Mono's registry: the agent's LoggingFolder ($FENRIREX_RUN/logs) and the policy that points the
# adapter at the web service on this machine (FenrirexServerNames localhost, FenrirexServerPort
# $FENRIREX_HTTPS_PORT, 8444 by default, as tools/web.sh serves it). Other policy values
# (RequireMFA, EnableDebugLogging, ...) are left as they are set.
#   013_FenrirexADFSAgent/adfs.sh UPN [PASSCODE]
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
csharp -e "var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Fenrirex\\ADFS Agent\");
  settings.SetValue(\"LoggingFolder\", \"$FENRIREX_RUN/logs\"); settings.Close();
  var policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Policies\\Fenrirex\\ADFS Agent\");
  policy.SetValue(\"FenrirexServerNames\", \"localhost\"); policy.SetValue(\"FenrirexServerPort\", \"${FENRIREX_HTTPS_PORT:-8444}\"); policy.Close();"
exec mono stubs/AdfsAuthentication/Example/bin/Debug/net48/AdfsExample.exe \
  013_FenrirexADFSAgent/src/bin/Debug/net48/Fenrirex.ADFS.Agent.dll Fenrirex.ADFS.Agent.MyAdapter "$@"
