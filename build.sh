#!/usr/bin/env bash
# Installs what the project needs (Debian packages), builds every part and runs all tests.
# Reads no standard input; stops whatever it started.
set -eu
cd "$(dirname "$0")"

need=""
for p in mono-complete mono-fastcgi-server4 nginx-light xvfb; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  sudo=""; [ "$(id -u)" = 0 ] || sudo="sudo -n"
  $sudo apt-get update -q </dev/null
  DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -q $need </dev/null
fi

export MONO_IOMAP=all
projects=$(find . -path ./out -prune -o \( -name '*.csproj' -o -name '*.vbproj' \) -print | sort)
for p in $projects; do
  dotnet build "$p" -nologo -v q </dev/null
done

# The tests need the web host (site, SQL Server stand-in) and a display for Windows Forms.
started=""
cleanup() {
  for s in $started; do
    case "$s" in
      xvfb) kill "$xvfb_pid" 2>/dev/null || true ;;
      *) bash "$s" stop </dev/null || true ;;
    esac
  done
}
trap cleanup EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1024x768x24 >/dev/null 2>&1 &
  xvfb_pid=$!; started="$started xvfb"; export DISPLAY=:97
fi
for s in 001_part/start.sh; do
  if [ -f "$s" ]; then bash "$s" start </dev/null; started="$started $s"; fi
done

failed=""
for p in $projects; do
  case "$p" in
    *[Tt]est*) dotnet test "$p" --no-build -nologo </dev/null || failed="$failed $p" ;;
  esac
done
if [ -n "$failed" ]; then
  echo "build.sh: tests failed in:$failed" >&2
  exit 1
fi
