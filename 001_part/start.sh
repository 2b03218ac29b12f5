#!/usr/bin/env bash
# The web host: `bash 001_part/start.sh [start]` builds what is missing, deploys the sites under out/,
# starts the SQL Server stand-in (127.0.0.1:14330), mono-fastcgi-server4 and nginx (127.0.0.1:8780)
# in the background and returns once they answer; `bash 001_part/start.sh stop` stops all three.
set -eu
cd "$(dirname "$0")/.."
top=$PWD
run=$top/out/host            # pid files, nginx's config, the servers' own logs
export MONO_IOMAP=all
sql_port=14330 fcgi_port=9780 web_port=8780

# Builds the project in a folder when its assembly is missing or older than its sources.
build() {
  local proj; proj=$(find "$1" -maxdepth 1 \( -name '*.csproj' -o -name '*.vbproj' \) | head -1)
  [ -n "$proj" ] || return 0
  local dll; dll=$(ls -t "$1"/bin/Debug/net48/*.dll "$1"/bin/Debug/net48/*.exe 2>/dev/null | head -1)
  if [ -z "$dll" ] || [ -n "$(find "$1" "$top/stubs" -newer "$dll" \( -name '*.cs' -o -name '*.vb' -o -name '*proj' \) -not -path '*/obj/*' -print -quit)" ]; then
    dotnet build "$proj" -nologo -v q </dev/null >&2
  fi
}

# deploy <site folder> <deployed folder> [project folder]: the site's files, its built assemblies in bin/.
deploy() {
  mkdir -p "$2/bin"
  cp -r "$1"/. "$2"/
  [ -n "${3:-}" ] || return 0
  build "$3"
  if [ -d "$3/bin/Debug/net48" ]; then cp "$3"/bin/Debug/net48/*.dll "$2/bin/"; fi
}

# wait_for <seconds> <pid file> <command...>: until the command succeeds, or the process has ended.
wait_for() {
  local n=$1 pidfile=$2; shift 2
  for _ in $(seq $((n * 4))); do
    "$@" && return 0
    kill -0 "$(cat "$pidfile")" 2>/dev/null || { echo "start.sh: $(basename "$pidfile" .pid) ended, see $run" >&2; return 1; }
    sleep 0.25
  done
  echo "start.sh: $(basename "$pidfile" .pid) does not answer, see $run" >&2; return 1
}
port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
page_ok() { [ "$(curl -s -o /dev/null -w '%{http_code}' "$1")" = 200 ]; }

# The SQL Server stand-in, on the TMS database of 001_part/db.
start_sql() {
  [ -d stubs/SqlServer ] || return 0
  build stubs/SqlServer
  local exe; exe=$(ls stubs/SqlServer/bin/Debug/net48/*.exe | head -1)
  mono "$exe" "$sql_port" "$top/001_part/db" </dev/null >"$run/sqlserver.log" 2>&1 &
  echo $! >"$run/sqlserver.pid"
  wait_for 60 "$run/sqlserver.pid" port_open $sql_port
}

stop() {
  for s in nginx fastcgi sqlserver; do
    local f=$run/$s.pid
    [ -f "$f" ] || continue
    local pid; pid=$(cat "$f")
    kill "$pid" 2>/dev/null || true
    for _ in $(seq 40); do kill -0 "$pid" 2>/dev/null || break; sleep 0.25; done
    kill -9 "$pid" 2>/dev/null || true
    rm -f "$f"
  done
}

start() {
  stop
  mkdir -p "$run/nginx" out/webtms/log
  apps="/WebTMS:$top/out/webtms/site"
  deploy 001_part/site out/webtms/site 001_part/src
  # CheckWebTMSServices reads ..\site\Web.Config (MONO_IOMAP maps backslashes, not case): laid before
  # the host starts, so that the host never sees a new config file in the running site.
  ln -sfn Web.config out/webtms/site/Web.Config
  if [ -d stubs/WebBookingService/site ]; then
    deploy stubs/WebBookingService/site out/webbooking/site stubs/WebBookingService
    apps="$apps,/WebBooking:$top/out/webbooking/site"
  fi
  if [ -d stubs/INFOWebService/site ]; then
    deploy stubs/INFOWebService/site out/info/site stubs/INFOWebService
    apps="$apps,/INFO:$top/out/info/site"
  fi

  start_sql

  fastcgi-mono-server4 --applications="$apps" --socket="tcp:127.0.0.1:$fcgi_port" </dev/null >"$run/fastcgi.log" 2>&1 &
  echo $! >"$run/fastcgi.pid"
  wait_for 60 "$run/fastcgi.pid" port_open $fcgi_port

  cat >"$run/nginx.conf" <<EOF
daemon off;
master_process off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
  access_log $run/nginx-access.log;
  client_body_temp_path $run/nginx/body;
  fastcgi_temp_path $run/nginx/fastcgi;
  proxy_temp_path $run/nginx/proxy;
  uwsgi_temp_path $run/nginx/uwsgi;
  scgi_temp_path $run/nginx/scgi;
  server {
    listen 127.0.0.1:$web_port;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fcgi_port;
    }
  }
}
EOF
  nginx -e "$run/nginx-error.log" -p "$run" -c "$run/nginx.conf" </dev/null >>"$run/nginx-error.log" 2>&1 &
  echo $! >"$run/nginx.pid"
  wait_for 120 "$run/nginx.pid" page_ok "http://127.0.0.1:$web_port/WebTMS/Service.asmx"
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: bash 001_part/start.sh [start|stop]" >&2; exit 2 ;;
esac
