#!/bin/bash
# Starts the MailSql tests' SMTP server (Debian's python3-aiosmtpd, smtpserver.py) on
# 127.0.0.1:2525 in the background and waits until it answers; "stop" ends it.
#   start-smtp.sh [start|stop]      needs: apt-get install -y python3-aiosmtpd
# Writes its pid to /tmp/MailSql.smtp.pid, its output to /tmp/MailSql.smtp.log, the messages it
# receives to /tmp/MailSql.smtp/ (MAILSQL_SMTP_PORT / MAILSQL_SMTP_SPOOL change these).
cd "$(dirname "$0")"
PORT="${MAILSQL_SMTP_PORT:-2525}"
PIDFILE=/tmp/MailSql.smtp.pid
if [ "${1:-start}" = stop ]; then
  [ -f "$PIDFILE" ] && kill "$(cat "$PIDFILE")" 2>/dev/null
  rm -f "$PIDFILE"
  exit 0
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then
  nohup /usr/bin/python3 smtpserver.py >/tmp/MailSql.smtp.log 2>&1 &
  echo $! >"$PIDFILE"
  for i in $(seq 1 50); do
    (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null && break
    sleep 0.2
  done
fi
(exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null || { echo "SMTP test server did not start"; cat /tmp/MailSql.smtp.log; exit 1; }
echo "SMTP test server on 127.0.0.1:$PORT"
