#!/bin/sh
# Starts LORVATIA (built into LORVATIA/src/bin) on http://127.0.0.1:8080:
# fastcgi-mono-server4 on 127.0.0.1:9080 behind nginx (LORVATIA/host/nginx.conf).
# The database is not started here (see scripts/db.sh); the Solr stand-in and the FTP server are.
# Usage: scripts/start-lorvatia.sh [stop]
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
APP="$ROOT/LORVATIA/src"
RUN=/tmp/lorvatia
FCGI_PORT=9080

stop() {
    if [ -f "$RUN/nginx.pid" ]; then
        kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
        rm -f "$RUN/nginx.pid"
    fi
    if [ -f "$RUN/fastcgi.pid" ]; then
        kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
        rm -f "$RUN/fastcgi.pid"
    fi
}

if [ "$1" = "stop" ]; then
    stop
    sh "$ROOT/scripts/solr.sh" stop
    sh "$ROOT/scripts/ftp.sh" stop
    exit 0
fi

stop
sh "$ROOT/scripts/solr.sh"
sh "$ROOT/scripts/ftp.sh"
mkdir -p "$RUN" "$RUN/files/imageslip" "$RUN/images/opacmemberimages"

MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$APP" \
    /socket=tcp:127.0.0.1:$FCGI_PORT /printlog=false >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"

nginx -p "$ROOT/LORVATIA/" -c host/nginx.conf

# Wait until the application answers (the first request compiles Global.asax).
i=0
while :; do
    code=$(curl -s -o /dev/null -m 60 -w '%{http_code}' http://127.0.0.1:8080/api/GetPatronType || true)
    case "$code" in
        000|502|503|504) ;;
        *) break ;;
    esac
    i=$((i + 1))
    if [ $i -ge 60 ]; then
        echo "LORVATIA did not answer; see $RUN/fastcgi.log and $RUN/nginx-error.log" >&2
        exit 1
    fi
    sleep 1
done
echo "LORVATIA is up on http://127.0.0.1:8080"
