# The settings every start and test run shares; sourced by tools/*.sh.
# Scratch state (event log, logs, servers) lives in .run/ under the checkout.
export FENRIREX_RUN="${FENRIREX_RUN:-$PWD/.run}"
mkdir -p "$FENRIREX_RUN/eventlog"
export MONO_EVENTLOG_TYPE="local:$FENRIREX_RUN/eventlog"
export MONO_IOMAP=all
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
