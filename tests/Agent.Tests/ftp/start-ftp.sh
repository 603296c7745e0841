#!/bin/bash
# Starts the Agent tests' FTP server (Debian's python3-pyftpdlib, ftpserver.py) on
# 127.0.0.1:2121 in the background and waits until it answers; "stop" ends it.
#   start-ftp.sh [start|stop]      needs: apt-get install -y python3-pyftpdlib
# Writes its pid to /tmp/Agent.ftp.pid, its output to /tmp/Agent.ftp.log; the login's root
# folder is /tmp/Agent.ftp/ (AGENT_FTP_PORT / AGENT_FTP_ROOT change these).
cd "$(dirname "$0")"
PORT="${AGENT_FTP_PORT:-2121}"
PIDFILE=/tmp/Agent.ftp.pid
if [ "${1:-start}" = stop ]; then
  [ -f "$PIDFILE" ] && kill "$(cat "$PIDFILE")" 2>/dev/null
  rm -f "$PIDFILE"
  exit 0
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then
  nohup /usr/bin/python3 ftpserver.py >/tmp/Agent.ftp.log 2>&1 &
  echo $! >"$PIDFILE"
  for i in $(seq 1 50); do
    (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null && break
    sleep 0.2
  done
fi
(exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null || { echo "FTP test server did not start"; cat /tmp/Agent.ftp.log; exit 1; }
echo "FTP test server on 127.0.0.1:$PORT"
