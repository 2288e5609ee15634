#!/usr/bin/env bash
# Starts OnlineUpdate on this machine with the stand-ins of stubs/: it writes the client
# installation's registry values where none are there yet (ClientInstall), starts the update
# service stand-in on port 18080 (src/App.config's WebServiceURL), puts stubs/ first on PATH for
# the msiexec stand-in, keeps event-log entries as files, and runs the program under xvfb-run where
# there is no display. Arguments go to the program: "now", or none for the policy run.
set -u
here=$(cd "$(dirname "$0")" && pwd)
export PATH="$here:$PATH"
export MONO_IOMAP=all
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$HOME/.mono/machine-registry}"
export MONO_EVENTLOG_TYPE="${MONO_EVENTLOG_TYPE:-local:$HOME/.mono/eventlog}"
[ -d "$MONO_REGISTRY_PATH/LocalMachine/software/lormevan/4902/install" ] ||
  mono "$here/ClientInstall/bin/Debug/net48/ClientInstall.exe"
mono "$here/UpdateService/bin/Debug/net48/UpdateService.exe" 18080 "$here/UpdateService/offer.xml" &
service=$!
trap 'kill $service 2>/dev/null' EXIT
for _ in $(seq 50); do (echo > /dev/tcp/localhost/18080) 2>/dev/null && break; sleep 0.1; done
program="$here/../src/bin/Debug/net48/OnlineUpdate.exe"
if [ -n "${DISPLAY:-}" ]; then mono "$program" "$@"; else xvfb-run -a mono "$program" "$@"; fi
