#!/usr/bin/env bash
# Installs what is missing, builds, starts PostgreSQL (its data in run/pgdata, or $PGDATA) and the
# host on 127.0.0.1, and prints the start page's address. Run, it serves until Ctrl-C; sourced
# (by test.sh), what it started stops when that script exits.
set -euo pipefail
cd "$(dirname "${BASH_SOURCE[0]}")"
ROOT=$PWD RUN=$PWD/run PGDATA=${PGDATA:-$PWD/run/pgdata} PGBIN=/usr/lib/postgresql/15/bin
export PGHOST=127.0.0.1 PGPORT=55432 PGUSER=cas PGPASSWORD=cas PGDATABASE=cas

if ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null || [ ! -x $PGBIN/initdb ]; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mono-fastcgi-server4 nginx-light postgresql
fi
npm install --no-audit --no-fund --silent
mkdir -p src/Scripts "$RUN/tmp"
cp node_modules/jquery/dist/jquery.min.js src/Scripts/jquery-3.1.0.min.js
cp node_modules/jquery-ui/dist/jquery-ui.min.js node_modules/jquery-ui/dist/themes/base/jquery-ui.min.css src/Scripts/
dotnet build src/App.vbproj -nologo -v q

stop() {
    kill $(cat "$RUN/fcgi.pid" "$RUN/nginx.pid" 2>/dev/null) 2>/dev/null || true
    runuser -u postgres -- $PGBIN/pg_ctl -D "$PGDATA" -m fast stop >/dev/null 2>&1 || true
}
trap stop EXIT

# PostgreSQL runs as the user postgres, who must reach the data folder.
d=$RUN; until [ "$d" = / ]; do chmod o+x "$d"; d=$(dirname "$d"); done
if [ ! -f "$PGDATA/PG_VERSION" ]; then
    mkdir -p "$PGDATA" && chown postgres "$PGDATA" && echo cas > "$RUN/pwfile" && chmod 644 "$RUN/pwfile"
    runuser -u postgres -- $PGBIN/initdb -D "$PGDATA" -U cas --pwfile="$RUN/pwfile" --auth=scram-sha-256 >/dev/null
    rm "$RUN/pwfile"
fi
runuser -u postgres -- $PGBIN/pg_ctl -D "$PGDATA" -w -l "$PGDATA/server.log" \
    -o "-p $PGPORT -c listen_addresses=127.0.0.1 -k $PGDATA" start >/dev/null
psql -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'cas'" | grep -q 1 || createdb cas
PGOPTIONS=--client-min-messages=warning psql -q -f src/App_Data/schema.sql

# The host compiles the page's markup with vbnc, which stubs/ hands on to the .NET SDK.
PATH=$ROOT/stubs:$PATH fastcgi-mono-server4 /applications=/:$ROOT/src/ /socket=tcp:127.0.0.1:9071 \
    >"$RUN/fcgi.log" 2>&1 &
echo $! > "$RUN/fcgi.pid"
nginx -p "$ROOT/" -c host/nginx.conf -e run/nginx-error.log
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8071/index.html && break; sleep 1; done
echo "Start page: http://127.0.0.1:8071/index.html?SrCode=<code>&SrSlno=<line>&SlNo=<line>"

if [ "${BASH_SOURCE[0]}" = "$0" ]; then
    wait
fi
