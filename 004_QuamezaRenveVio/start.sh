#!/usr/bin/env bash
# Starts RenveVio from out/renvevio/bin (READRP.EXE beside it, logs in out/renvevio/Log/<yyyyMM>/).
# No argument: the console run on the config's Port. Arguments (-service, -i, -u) pass through;
# -service runs under Mono's service host, mono-service, in the background: stop it with
# kill $(cat out/renvevio/RenveVio.lock).
set -eu
root="$(cd "$(dirname "$0")/.." && pwd)"
build="$root/004_QuamezaRenveVio/src/bin/Debug/net48"
readrp="$root/stubs/READRP/bin/Debug/net48"
if [ ! -f "$build/RenveVio.exe" ] || [ ! -f "$readrp/READRP.exe" ]; then
  dotnet build "$root/004_QuamezaRenveVio/src/RenveVio.csproj" -nologo -v q </dev/null
  dotnet build "$root/stubs/READRP/READRP.csproj" -nologo -v q </dev/null
fi
bin="$root/out/renvevio/bin"
mkdir -p "$bin"
cp "$build/RenveVio.exe" "$build/RenveVio.exe.config" "$build/NSpring.Logging.dll" "$bin/"
# LSession runs "READRP.EXE": Mono finds it, by that exact name and executable, in the working directory.
cp "$readrp/READRP.exe" "$bin/READRP.EXE"
chmod +x "$bin/READRP.EXE"
cd "$bin"
export MONO_IOMAP=all
lock="$root/out/renvevio/RenveVio.lock"
case " $* " in
  *" -service "*)
    # The service ends by Environment.Exit, so mono-service leaves its lock file behind, and it
    # refuses to start while that file exists.
    if [ -f "$lock" ] && ! kill -0 "$(cat "$lock")" 2>/dev/null; then rm -f "$lock"; fi
    exec mono-service -l:"$lock" RenveVio.exe "$@" ;;
esac
exec mono RenveVio.exe "$@"
