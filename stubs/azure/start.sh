#!/usr/bin/env bash
# Azure stand-in: starts server.py (HTTPS on 127.0.0.1, answering from data/tenant.json) in the
# background, once; makes Mono trust its self-signed certificate; waits until it answers.
# Port: AZURE_STANDIN_PORT (default 44321); the programs find it through ARKWE_AZURE_BASEURL
# (default https://localhost:44321/: Mono checks the host name, which the certificate names).
# Storage services (plain HTTP, path-style): blob on AZURE_STANDIN_STORAGEPORT (default 44322),
# queue on the next port, table on the second after it, file on the third; the programs find them through
# ARKWE_AZURE_STORAGEURL (default http://127.0.0.1:44322/).
# Certificate, key, signing secret, log and pid live in AZURE_STANDIN_STATE.
set -euo pipefail
here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
port="${AZURE_STANDIN_PORT:-44321}"
storage_port="${AZURE_STANDIN_STORAGEPORT:-44322}"
state="${AZURE_STANDIN_STATE:-${TMPDIR:-/tmp}/azure-standin}"
mkdir -p "$state"

answers() {
  python3 - "$port" <<'PY'
import ssl, sys, urllib.request
ctx = ssl.create_default_context(); ctx.check_hostname = False; ctx.verify_mode = ssl.CERT_NONE
try:
    urllib.request.urlopen("https://127.0.0.1:%s/" % sys.argv[1], context=ctx, timeout=2).read()
except Exception:
    sys.exit(1)
PY
}

if [ ! -s "$state/cert.pem" ] || [ ! -s "$state/key.pem" ]; then
  command -v openssl >/dev/null || { apt-get install -y -qq openssl >/dev/null; }
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost" \
    -addext "subjectAltName=IP:127.0.0.1,DNS:localhost" -addext "basicConstraints=critical,CA:TRUE" \
    -keyout "$state/key.pem" -out "$state/cert.pem" 2>/dev/null
fi

# Mono checks server certificates against its own stores: add this one to the user's Trust
# stores (the hashed PEM store that Mono's default TLS reads, and the older one through certmgr).
trust="${XDG_CONFIG_HOME:-$HOME/.config}/.mono/new-certs/Trust"
mkdir -p "$trust"
cp "$state/cert.pem" "$trust/$(openssl x509 -in "$state/cert.pem" -noout -subject_hash).0"
if command -v certmgr >/dev/null; then
  openssl x509 -in "$state/cert.pem" -outform der -out "$state/cert.cer"
  certmgr -add -c Trust "$state/cert.cer" >/dev/null
fi

if answers; then
  echo "Azure stand-in already answers on https://localhost:$port/"
  exit 0
fi

nohup python3 "$here/server.py" --port "$port" --storage-port "$storage_port" --data "$here/data" --state "$state" >>"$state/server.log" 2>&1 &
echo $! > "$state/server.pid"
for _ in $(seq 1 50); do
  if answers; then
    echo "Azure stand-in answers on https://localhost:$port/ (pid $(cat "$state/server.pid"))"
    exit 0
  fi
  sleep 0.2
done
echo "Azure stand-in did not start; see $state/server.log" >&2
tail -n 20 "$state/server.log" >&2 || true
exit 1
