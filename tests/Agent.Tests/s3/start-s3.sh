#!/bin/bash
# Starts the Agent tests' S3 server (npm's @20minutes/s3rver, an S3 emulator, run by s3server.js) on
# 127.0.0.1:4568 in the background with the bucket "agent-tests" and waits until it answers; "stop" ends it.
#   start-s3.sh [start|stop]      needs: node and npm; the emulator is installed into node_modules/
#   here when missing (not committed). npm's plain s3rver would not do: it keeps the AWS SDK's
#   aws-chunked uploads undecoded.
# Its login is the emulator's own (S3RVER / S3RVER). The test points the AWS SDK at it with the SDK's
# own variables (AWS_ENDPOINT_URL_S3, AWS_REQUEST_CHECKSUM_CALCULATION=WHEN_REQUIRED: the emulator
# refuses the SDK's trailing checksum).
# Writes its pid to /tmp/Agent.s3.pid, its output to /tmp/Agent.s3.log, its objects to /tmp/Agent.s3/
# (AGENT_S3_PORT changes the port).
cd "$(dirname "$0")"
PORT="${AGENT_S3_PORT:-4568}"
if [ "${1:-start}" != stop ]; then
  if [ ! -f node_modules/@20minutes/s3rver/lib/cli.js ]; then
    npm install --no-save --no-audit --no-fund @20minutes/s3rver@5.0.0 >/tmp/Agent.s3.npm.log 2>&1 || { echo "npm install of the S3 test server failed"; cat /tmp/Agent.s3.npm.log; exit 1; }
  fi
  mkdir -p /tmp/Agent.s3
fi
exec bash ../../test-server.sh "${1:-start}" "S3 test server" "$PORT" Agent.s3 node s3server.js -d /tmp/Agent.s3 -a 127.0.0.1 -p "$PORT" --configure-bucket agent-tests
