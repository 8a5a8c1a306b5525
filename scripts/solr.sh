#!/bin/sh
# Starts the Solr stand-in (stubs/solr/solr.py) in the background on 127.0.0.1:8983 and waits until it answers.
# Usage: scripts/solr.sh [stop]
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=/tmp/lorvatia-solr
PORT=${SOLR_PORT:-8983}
mkdir -p "$RUN"
if [ -f "$RUN/solr.pid" ]; then
    kill "$(cat "$RUN/solr.pid")" 2>/dev/null || true
    rm -f "$RUN/solr.pid"
fi
[ "$1" = "stop" ] && exit 0
nohup /usr/bin/python3 "$ROOT/stubs/solr/solr.py" "$PORT" >"$RUN/solr.log" 2>&1 &
echo $! >"$RUN/solr.pid"
i=0
until curl -s -o /dev/null "http://127.0.0.1:$PORT/solr/catalog/select?q=*:*&rows=0"; do
    i=$((i + 1))
    if [ $i -ge 50 ]; then echo "Solr stand-in did not answer; see $RUN/solr.log" >&2; exit 1; fi
    sleep 0.2
done
echo "Solr stand-in is up on http://127.0.0.1:$PORT/solr"
