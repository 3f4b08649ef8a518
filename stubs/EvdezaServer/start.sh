#!/bin/bash
# Start script of the Evdeza service stand-in: makes a fresh localhost certificate (outside the repo),
# lets Mono trust it (cert-sync --user) and runs the server.
# Usage: start.sh PORT DATAFILE     |     start.sh --cert-only  (prints the .pfx path and its password file)
# Each certificate gets its own subject: cert-sync names trusted files by subject hash, so a repeated subject got the new one removed.
set -e
HERE="$(cd "$(dirname "$0")" && pwd)"
CERT_DIR="${EVDEZA_CERT_DIR:-$HOME/.evdeza-cert}"
mkdir -p "$CERT_DIR" && chmod 700 "$CERT_DIR"
openssl rand -hex 16 > "$CERT_DIR/server.pass"
openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=localhost/O=Evdeza stand-in $(date +%s%N)" -addext "subjectAltName=DNS:localhost" \
  -keyout "$CERT_DIR/key.pem" -out "$CERT_DIR/cert.pem" 2>/dev/null
openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout "file:$CERT_DIR/server.pass" \
  -inkey "$CERT_DIR/key.pem" -in "$CERT_DIR/cert.pem" -out "$CERT_DIR/server.pfx"
cert-sync --user "$CERT_DIR/cert.pem" >/dev/null
if [ "$1" = "--cert-only" ]; then echo "$CERT_DIR/server.pfx $CERT_DIR/server.pass"; exit 0; fi
[ $# -eq 2 ] || { echo "usage: $0 PORT DATAFILE | $0 --cert-only" >&2; exit 2; }
EXE="$HERE/bin/Debug/EvdezaServer.exe"
[ -f "$EXE" ] || dotnet build "$HERE/EvdezaServer.vbproj" >&2
exec mono "$EXE" "$1" "$2" "$CERT_DIR/server.pfx" "$(cat "$CERT_DIR/server.pass")"
