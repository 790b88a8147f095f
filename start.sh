#!/usr/bin/env bash
# Builds the site, creates its database when it is missing, and serves src/ on http://127.0.0.1:$PORT
# (default 8080): fastcgi-mono-server4 on 127.0.0.1:$FASTCGI_PORT (default PORT+1000) behind nginx.
# Stops both when it ends (Ctrl+C, SIGTERM, or either server stopping).
set -euo pipefail
cd "$(dirname "$0")"
PORT="${PORT:-8080}"
FASTCGI_PORT="${FASTCGI_PORT:-$((PORT + 1000))}"
ROOT="$PWD/src"

dotnet build src/App.vbproj -nologo -v q
[ -f src/App_Data/emr.db ] || sqlite3 src/App_Data/emr.db < src/App_Data/schema.sql

RUN="$(mktemp -d)"
chmod 755 "$RUN"
sed -e "s|@PORT@|$PORT|g" -e "s|@FASTCGI_PORT@|$FASTCGI_PORT|g" -e "s|@ROOT@|$ROOT|g" -e "s|@RUN@|$RUN|g" \
    host/nginx.conf > "$RUN/nginx.conf"
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$RUN"' EXIT
trap 'exit 0' INT TERM

fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" /printlog=True &
nginx -p "$RUN" -c "$RUN/nginx.conf" -e "$RUN/error.log" &
echo "Serving http://127.0.0.1:$PORT/EMR/Allergies.aspx?PT_No=P1001&DoCode=D01&VisitNo=V1&OPIP=IP"
wait -n
