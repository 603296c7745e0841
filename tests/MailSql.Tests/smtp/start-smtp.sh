#!/bin/bash
# Starts the MailSql tests' SMTP server (Debian's python3-aiosmtpd, smtpserver.py) on
# 127.0.0.1:2525 in the background and waits until it answers; "stop" ends it.
#   start-smtp.sh [start|stop]      needs: apt-get install -y python3-aiosmtpd
# Writes its pid to /tmp/MailSql.smtp.pid, its output to /tmp/MailSql.smtp.log, the messages it
# receives to /tmp/MailSql.smtp/ (MAILSQL_SMTP_PORT / MAILSQL_SMTP_SPOOL change these).
cd "$(dirname "$0")"
PORT="${MAILSQL_SMTP_PORT:-2525}"
exec bash ../../test-server.sh "${1:-start}" "SMTP test server" "$PORT" MailSql.smtp /usr/bin/python3 smtpserver.py
