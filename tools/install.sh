#!/usr/bin/env bash
# Does the installer's part for the server side on this machine (the server service 012, the sites
# of tools/web.sh, the console 016), in Mono's registry at HKLM\SOFTWARE\Fenrirex\Authentication Server:
# - ProgramFolder, $FENRIREX_RUN/server/, the one program folder: links to the message and letter
#   templates and dictionary.txt of the console's build (016, which holds Core's too), and
#   wwwroot/Web.config and wwwroot/Admin/Web.config, links to the Web.config files of the
#   self-service (018) and admin (019) sites that tools/web.sh serves, as installed under IIS;
# - LoggingFolder $FENRIREX_RUN/server/logs, logging on; AllowedHttpIpAddresses and
#   RadiusAccessChallengeOverrideIpAddresses empty (no address listed) unless set already;
# - unless FenrirexServerNames is set already, the Exchange agent's (014) server: the web service
#   (/Services) on this machine over HTTP on $FENRIREX_HTTP_PORT (8080 by default), as tools/web.sh
#   serves it (its HTTPS certificate is self-signed).
# Build first (016_FenrirexMMC).
#   tools/install.sh
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
folder="$FENRIREX_RUN/server"
console="$PWD/016_FenrirexMMC/src/bin/Debug/net48"
[ -f "$console/dictionary.txt" ] || { echo "install.sh: build 016_FenrirexMMC first" >&2; exit 1; }
mkdir -p "$folder/logs" "$folder/wwwroot/Admin"
ln -sf "$console"/*.html "$console/dictionary.txt" "$folder/"
ln -sf "$PWD/018_Web/src/Web.config" "$folder/wwwroot/Web.config"
ln -sf "$PWD/019_Admin/src/Web.config" "$folder/wwwroot/Admin/Web.config"
csharp -e "var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Fenrirex\\Authentication Server\");
  settings.SetValue(\"ProgramFolder\", \"$folder/\"); settings.SetValue(\"LoggingFolder\", \"$folder/logs\"); settings.SetValue(\"LoggingEnabled\", 1);
  foreach (var name in new[] { \"AllowedHttpIpAddresses\", \"RadiusAccessChallengeOverrideIpAddresses\" }) if (settings.GetValue(name) == null) settings.SetValue(name, \"\");
  if (settings.GetValue(\"FenrirexServerNames\") == null) { settings.SetValue(\"FenrirexServerNames\", \"localhost\");
    settings.SetValue(\"FenrirexServerPort\", \"${FENRIREX_HTTP_PORT:-8080}\"); settings.SetValue(\"FenrirexServerDisableSsl\", 1); }
  settings.Close();"
