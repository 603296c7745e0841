#!/usr/bin/env bash
# Stand-in for SQL Server for this project's tests and runs: builds the stand-in and starts it in
# the background on 127.0.0.1, then waits until its port accepts connections.
#   start.sh [start|stop]
# Environment (all optional):
#   SQLSTANDIN_PORT      TCP port (default 1433)
#   SQLSTANDIN_BROWSER_PORT  UDP port answering instance look-ups (default 1434, 0 = off)
#   SQLSTANDIN_RUN       folder of the build, pid file and log (default /tmp/sqlstandin)
#   SQLSTANDIN_DATA      folder of the database files (default $SQLSTANDIN_RUN/data)
#   SQLSTANDIN_USER      SQL login (default sa)
#   SQLSTANDIN_PASSWORD  its password (default StandIn_Pass1)
#   SQLSTANDIN_KEEP_DATA 1 keeps the databases of an earlier start (default: each start begins
#                        with only master)
# Writes its pid to $SQLSTANDIN_RUN/sqlstandin.pid and its output to $SQLSTANDIN_RUN/sqlstandin.log.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
run="${SQLSTANDIN_RUN:-/tmp/sqlstandin}"
port="${SQLSTANDIN_PORT:-1433}"
browser="${SQLSTANDIN_BROWSER_PORT:-1434}"
data="${SQLSTANDIN_DATA:-$run/data}"
user="${SQLSTANDIN_USER:-sa}"
password="${SQLSTANDIN_PASSWORD:-StandIn_Pass1}"
pidfile="$run/sqlstandin.pid"
mkdir -p "$run"

stop() {
  if [ -f "$pidfile" ]; then
    pid="$(cat "$pidfile")"
    if kill -0 "$pid" 2>/dev/null; then
      kill "$pid"
      for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
    fi
    rm -f "$pidfile"
  fi
}

case "${1:-start}" in
  stop) stop; exit 0 ;;
  start) ;;
  *) echo "usage: $0 [start|stop]" >&2; exit 2 ;;
esac

stop
if [ "${SQLSTANDIN_KEEP_DATA:-0}" != 1 ] && [ -d "$data" ]; then
  rm -f "$data"/*.sqlite "$data"/*.sqlite-wal "$data"/*.sqlite-shm
fi
dotnet build "$here/SqlServerStandIn.csproj" -c Release -o "$run/bin" -nologo -v q >"$run/build.log" 2>&1 || { cat "$run/build.log" >&2; exit 1; }
nohup dotnet "$run/bin/SqlServerStandIn.dll" --port "$port" --browser-port "$browser" --data "$data" --user "$user:$password" >"$run/sqlstandin.log" 2>&1 &
echo $! >"$pidfile"
for _ in $(seq 1 100); do
  if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
    echo "SQL Server stand-in on 127.0.0.1:$port (pid $(cat "$pidfile")), data in $data, login $user"
    exit 0
  fi
  if ! kill -0 "$(cat "$pidfile")" 2>/dev/null; then cat "$run/sqlstandin.log" >&2; exit 1; fi
  sleep 0.2
done
echo "SQL Server stand-in did not start listening on port $port" >&2
cat "$run/sqlstandin.log" >&2
exit 1
