#!/usr/bin/env bash
# Shows the item details of the reservation GUIDs given as arguments in the example host of the
# InteropUserControl (builds it when needed). Its log goes to out/interop/log/<yyyyMM>/.
# The INFO web service (stand-in) is served by `bash 001_part/start.sh`.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$here/example/ExampleHost.vbproj" -nologo -v q </dev/null >/dev/null
mkdir -p "$here/../out/interop"
cd "$here/../out/interop"
export MONO_IOMAP=all
run=""; [ -n "${DISPLAY:-}" ] || run="xvfb-run -a"
exec $run mono "$here/example/bin/Debug/net48/ExampleHost.exe" "$@"
