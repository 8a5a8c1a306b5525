#!/bin/bash
# Starts the directory stand-in (slapd on 127.0.0.1:$LDAP_PORT, default 3890) with a fresh data dir
# holding stubs/ldap/base.ldif and the LDIF file given as argument; `scripts/ldap.sh stop` stops it.
# Running it again restarts it with only the given accounts.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
PORT=${LDAP_PORT:-3890}
DIR=${LDAP_DIR:-/tmp/libs-ldap-$PORT}

stop() {
    if [ -f "$DIR/slapd.pid" ]; then
        pid=$(cat "$DIR/slapd.pid")
        kill "$pid" 2>/dev/null || true
        for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
        rm -f "$DIR/slapd.pid"
    fi
}

if [ "$1" = stop ]; then stop; exit 0; fi
LDIF=${1:?usage: scripts/ldap.sh ACCOUNTS.ldif | stop}
[ -f "$LDIF" ] || { echo "no such file: $LDIF" >&2; exit 1; }

stop
rm -rf "$DIR"
mkdir -p "$DIR/data"
sed -e "s|@DIR@|$DIR|g" -e "s|@STUBS@|$ROOT/stubs/ldap|g" "$ROOT/stubs/ldap/slapd.conf.in" > "$DIR/slapd.conf"
{ cat "$ROOT/stubs/ldap/base.ldif"; echo; cat "$LDIF"; } | slapadd -q -f "$DIR/slapd.conf"
slapd -f "$DIR/slapd.conf" -h "ldap://127.0.0.1:$PORT/"
for _ in $(seq 100); do
    if ldapsearch -x -H "ldap://127.0.0.1:$PORT" -b dc=example,dc=com -s base dn >/dev/null 2>&1; then
        echo "slapd answers on ldap://127.0.0.1:$PORT"
        exit 0
    fi
    sleep 0.1
done
echo "slapd did not answer on port $PORT" >&2
exit 1
