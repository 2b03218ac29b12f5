#!/usr/bin/env bash
# Lays CheckWebTMSServices out at out/webtms/CheckWebTMSServices/, beside the site and log folders
# that `bash 001_part/start.sh` deploys (with the site's Web.Config link), and runs it there with the
# given arguments (e.g. -tr). It changes nothing in the site folder.
# Its log is out/webtms/CheckWebTMSServices/CheckWebTMS.log.
set -eu
root="$(cd "$(dirname "$0")/.." && pwd)"
src="$root/002_CheckWebTMSServices/src"
build="$src/bin/Debug/net48"
if [ ! -f "$build/CheckWebTMSServices.exe" ] || [ -n "$(find "$src" "$root/001_part/site/Web.config" -newer "$build/CheckWebTMSServices.exe" \( -name '*.vb' -o -name '*proj' -o -name '*.resx' -o -name '*.config' \) -not -path '*/obj/*' -not -path '*/bin/*' -print -quit)" ]; then
  dotnet build "$src/CheckWebTMSServices.vbproj" -nologo -v q </dev/null >&2
fi
tool="$root/out/webtms/CheckWebTMSServices"
mkdir -p "$tool"
cp "$build/CheckWebTMSServices.exe" "$build/CheckWebTMSServices.exe.config" "$tool/"
cd "$tool"
export MONO_IOMAP=all
exec mono CheckWebTMSServices.exe "$@"
