#!/bin/bash
# Starts one of the tests' servers in the background and waits until it answers on 127.0.0.1:PORT, or
# ends it; each server's start script (smtp, ftp, s3) calls it from its own folder.
#   test-server.sh start|stop NAME PORT ID COMMAND...
# NAME is told in the messages; the pid goes to /tmp/ID.pid, the server's output to /tmp/ID.log.
ACTION=$1 NAME=$2 PORT=$3 ID=$4
shift 4
PIDFILE=/tmp/$ID.pid
if [ "$ACTION" = stop ]; then
  [ -f "$PIDFILE" ] && kill "$(cat "$PIDFILE")" 2>/dev/null
  rm -f "$PIDFILE"
  exit 0
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then
  nohup "$@" >/tmp/$ID.log 2>&1 &
  echo $! >"$PIDFILE"
  for i in $(seq 1 50); do
    (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null && break
    sleep 0.2
  done
fi
(exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null || { echo "$NAME did not start"; cat /tmp/$ID.log; exit 1; }
echo "$NAME on 127.0.0.1:$PORT"
