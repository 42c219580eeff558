#!/usr/bin/env bash
# Builds the whole solution and runs every test under Mono, starting first what the tests need:
# the directory (Samba AD DC) and the outside servers' stand-ins, stopped again at the end.
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
# All is built before any test runs: a part's tests start others (tools/install.sh takes the
# console's build). With --no-build, as built already.
[[ " $* " == *" --no-build "* ]] || { dotnet build Fenrirex.sln -nologo -v q; set -- --no-build "$@"; }
trap 'tools/servers.sh stop; tools/directory.sh stop' EXIT
tools/directory.sh start
tools/servers.sh start
# The WinForms programs' tests need an X display.
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 -nolisten tcp & xpid=$!
  trap 'kill $xpid; tools/servers.sh stop; tools/directory.sh stop' EXIT
  export DISPLAY=:99; sleep 1
fi
# One test project at a time: several start the same servers, pipes and directory entries. The
# tests run as a machine of the directory's domain: in their own UTS namespace whose NIS domain name
# (which Mono reports as the computer's domain) is the directory's. A test that hangs (the agents'
# channels wait 23 minutes for an answer) is stopped after 5 minutes and named, and the rest run on.
# A project's test classes run one after another too: Mono now and then crashes (SIGSEGV in
# mono_metadata_decode_row_col) when several start at once.
unshare --uts sh -c 'domainname "$FENRIREX_AD_DOMAIN" && exec dotnet test Fenrirex.sln -m:1 --blame-hang-timeout 5m --blame-hang-dump-type none "$@" -- xUnit.ParallelizeTestCollections=false' sh "$@"
