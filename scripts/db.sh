#!/bin/bash
# Starts PostgreSQL 15 and lays a clean lorvatia database (orafce, stubs/postgres/compat.sql, then
# LORVATIA/src/App_Data/schema.sql). Run as root; safe to run again.
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
DB="${LORVATIA_DB:-lorvatia}"

if ! pg_lsclusters -h | grep -q '^15 *main '; then
    pg_createcluster 15 main
fi
pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start

psql_as_postgres() { runuser -u postgres -- psql -X -q -v ON_ERROR_STOP=1 "$@"; }

for i in $(seq 1 50); do
    psql_as_postgres -d postgres -c 'select 1' >/dev/null 2>&1 && break
    sleep 0.2
done

TZNAME="$(cat /etc/timezone 2>/dev/null || echo UTC)"

psql_as_postgres -d postgres >/dev/null <<SQL
SELECT pg_terminate_backend(pid) FROM pg_stat_activity WHERE datname = '$DB' AND pid <> pg_backend_pid();
DROP DATABASE IF EXISTS $DB;
DO \$\$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'lorvatia') THEN
    CREATE ROLE lorvatia LOGIN PASSWORD 'lorvatia';
  ELSE
    ALTER ROLE lorvatia LOGIN PASSWORD 'lorvatia';
  END IF;
END \$\$;
CREATE DATABASE $DB OWNER lorvatia;
SQL

psql_as_postgres -d $DB <<SQL
CREATE EXTENSION orafce;
ALTER DATABASE $DB SET search_path = "\$user", public, oracle, pg_catalog;
ALTER DATABASE $DB SET orafce.timezone = '$TZNAME';
ALTER DATABASE $DB SET timezone = '$TZNAME';
GRANT ALL ON SCHEMA public TO lorvatia;
SQL

export PGPASSWORD=lorvatia
psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U lorvatia -d $DB -f "$ROOT/stubs/postgres/compat.sql"
psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U lorvatia -d $DB -f "$ROOT/LORVATIA/src/App_Data/schema.sql"
echo "$DB database ready"
