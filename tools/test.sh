#!/usr/bin/env bash
# Builds the whole solution and runs every test under Mono, starting first what the tests need.
set -euo pipefail
cd "$(dirname "$0")/.."
source tools/env.sh
tools/servers.sh start
trap 'tools/servers.sh stop' EXIT
dotnet test Fenrirex.sln "$@"
