#!/usr/bin/env bash
# Starts the SMTP sink (smtp_sink.py) in the background on 127.0.0.1:${SMTP_SINK_PORT:-2525}; mail is
# kept in ${SMTP_SINK_DIR:-stubs/smtp/mail}. Returns at once; does nothing when the port is already served.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"
port="${SMTP_SINK_PORT:-2525}"
dir="${SMTP_SINK_DIR:-$here/mail}"
listening() { python3 -c "import socket,sys; s=socket.socket(); s.settimeout(1); sys.exit(s.connect_ex(('127.0.0.1', $port)))"; }
if listening; then exit 0; fi
mkdir -p "$dir"
nohup python3 "$here/smtp_sink.py" "$port" "$dir" >"$dir/.sink.log" 2>&1 &
echo $! >"$dir/.sink.pid"
for _ in $(seq 1 50); do listening && exit 0; sleep 0.1; done
echo "smtp sink did not start on port $port" >&2
exit 1
