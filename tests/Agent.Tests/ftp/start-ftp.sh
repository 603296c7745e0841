#!/bin/bash
# Starts the Agent tests' FTP server (Debian's python3-pyftpdlib, ftpserver.py) on
# 127.0.0.1:2121 in the background and waits until it answers; "stop" ends it.
#   start-ftp.sh [start|stop]      needs: apt-get install -y python3-pyftpdlib
# Writes its pid to /tmp/Agent.ftp.pid, its output to /tmp/Agent.ftp.log; the login's root
# folder is /tmp/Agent.ftp/ (AGENT_FTP_PORT / AGENT_FTP_ROOT change these).
cd "$(dirname "$0")"
PORT="${AGENT_FTP_PORT:-2121}"
exec bash ../../test-server.sh "${1:-start}" "FTP test server" "$PORT" Agent.ftp /usr/bin/python3 ftpserver.py
