#!/usr/bin/env bash
# Starts the local PostgreSQL that stands in for SQL Server and loads the database anew:
# installs PostgreSQL when missing, keeps its own cluster in $PGDATA_DIR (default /tmp/apunte-pg)
# on 127.0.0.1:$PGPORT (default 54329), (re)creates database "apunte" owned by user "apunte"
# (password "apunte"), then loads stubs/sqlserver/*.sql and db/*.sql in name order.
# Run as root (the cluster then belongs to the "postgres" user) or as the cluster's owner.
set -euo pipefail

ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
PGDATA_DIR="${PGDATA_DIR:-/tmp/apunte-pg}"
PGPORT="${PGPORT:-54329}"
DB=apunte

if ! ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1; then
    [ "$(id -u)" = 0 ] || { echo "pg-start: PostgreSQL is missing; run as root to install it" >&2; exit 1; }
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
BIN="$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)"

if [ "$(id -u)" = 0 ]; then
    id postgres >/dev/null 2>&1 || useradd --system --home-dir /var/lib/postgresql --shell /bin/bash postgres
    mkdir -p "$PGDATA_DIR"
    chown postgres: "$PGDATA_DIR"
    AS=(runuser -u postgres --)
else
    mkdir -p "$PGDATA_DIR"
    AS=()
fi
chmod 700 "$PGDATA_DIR"

if [ ! -f "$PGDATA_DIR/PG_VERSION" ]; then
    LOC=(--no-locale)
    if locale -a 2>/dev/null | grep -qix 'c\.utf-\?8'; then LOC=(--locale=C.UTF-8); fi
    "${AS[@]}" "$BIN/initdb" -D "$PGDATA_DIR" -U postgres -E UTF8 "${LOC[@]}" \
        --auth-local=trust --auth-host=scram-sha-256 >/dev/null
fi

if ! "${AS[@]}" "$BIN/pg_ctl" -D "$PGDATA_DIR" status >/dev/null 2>&1; then
    "${AS[@]}" "$BIN/pg_ctl" -D "$PGDATA_DIR" -l "$PGDATA_DIR/server.log" -w \
        -o "-p $PGPORT -c listen_addresses=127.0.0.1 -k $PGDATA_DIR" start >/dev/null
fi

PSQL=("${AS[@]}" "$BIN/psql" -X -q -h "$PGDATA_DIR" -p "$PGPORT" -v ON_ERROR_STOP=1)
"${PSQL[@]}" -U postgres -d postgres <<SQL
SET client_min_messages = warning;
DO \$\$ BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$DB') THEN CREATE ROLE $DB LOGIN; END IF;
    PERFORM pg_terminate_backend(pid) FROM pg_stat_activity WHERE datname = '$DB' AND pid <> pg_backend_pid();
END \$\$;
ALTER ROLE $DB LOGIN PASSWORD '$DB';
DROP DATABASE IF EXISTS $DB;
CREATE DATABASE $DB OWNER $DB ENCODING 'UTF8' TEMPLATE template0;
SQL

for f in "$ROOT"/stubs/sqlserver/*.sql "$ROOT"/db/*.sql; do
    [ -f "$f" ] || continue
    echo "pg-start: loading ${f#"$ROOT"/}"
    "${PSQL[@]}" -U "$DB" -d "$DB" < "$f"
done

echo "pg-start: Host=127.0.0.1;Port=$PGPORT;Database=$DB;Username=$DB;Password=$DB"
