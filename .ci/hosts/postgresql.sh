#!/usr/bin/env bash
# PostgreSQL host for the PostgreSQL data store: installs Debian's postgresql, starts the cluster
# on 127.0.0.1:5432 in the background and creates the test role and database. Idempotent.
# Database requestmanager, role rm_test / password rm_test_pw (override with RM_PG_DB/RM_PG_USER/RM_PG_PASSWORD).
# The tests apply Database/PostgreSQL/CreateTables.sql themselves, each run in a schema of its own;
# for a product run apply it once: psql "host=127.0.0.1 dbname=requestmanager user=rm_test password=rm_test_pw" -f Database/PostgreSQL/CreateTables.sql
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
DB="${RM_PG_DB:-requestmanager}"
DB_USER="${RM_PG_USER:-rm_test}"
DB_PASSWORD="${RM_PG_PASSWORD:-rm_test_pw}"

if ! command -v pg_lsclusters >/dev/null 2>&1 || [ -z "$(pg_lsclusters -h 2>/dev/null)" ]; then
    apt-get update
    apt-get install -y postgresql
fi

read -r VERSION CLUSTER _ < <(pg_lsclusters -h | head -n 1)
CONF="/etc/postgresql/$VERSION/$CLUSTER/conf.d/requestmanager.conf"
WANTED="$(printf "listen_addresses = '127.0.0.1'\nport = 5432")"
if [ "$(cat "$CONF" 2>/dev/null)" != "$WANTED" ]; then
    echo "$WANTED" > "$CONF"
    # A cluster that apt started before this file existed listens elsewhere: restart it.
    pg_ctlcluster "$VERSION" "$CLUSTER" stop >/dev/null 2>&1 || true
fi
if ! pg_lsclusters -h | awk -v v="$VERSION" -v c="$CLUSTER" '$1==v && $2==c {print $4}' | grep -q online; then
    pg_ctlcluster "$VERSION" "$CLUSTER" start
fi
for _ in $(seq 1 60); do
    pg_isready -h 127.0.0.1 -p 5432 -q && break
    sleep 1
done
pg_isready -h 127.0.0.1 -p 5432 -q

su postgres -c "cd / && psql -v ON_ERROR_STOP=1 -q" <<SQL
SELECT format('CREATE ROLE %I LOGIN', '${DB_USER}') WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '${DB_USER}')\gexec
ALTER ROLE "${DB_USER}" LOGIN PASSWORD '${DB_PASSWORD}';
SELECT format('CREATE DATABASE %I OWNER %I', '${DB}', '${DB_USER}') WHERE NOT EXISTS (SELECT 1 FROM pg_database WHERE datname = '${DB}')\gexec
SQL
echo "postgresql: 127.0.0.1:5432 database ${DB} user ${DB_USER}"
