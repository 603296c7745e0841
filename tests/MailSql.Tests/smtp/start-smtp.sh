#!/bin/bash
# Starts the MailSql tests' SMTP server (Debian's python3-aiosmtpd) on 127.0.0.1:2525 in the
# background and waits until it answers. Needs: apt-get install -y python3-aiosmtpd
cd "$(dirname "$0")"
PORT="${MAILSQL_SMTP_PORT:-2525}"
if ! (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then
  nohup /usr/bin/python3 smtpserver.py >/tmp/MailSql.smtp.log 2>&1 &
  echo $! >/tmp/MailSql.smtp.pid
  for i in $(seq 1 50); do
    (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null && break
    sleep 0.2
  done
fi
(exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null || { echo "SMTP test server did not start"; cat /tmp/MailSql.smtp.log; exit 1; }
