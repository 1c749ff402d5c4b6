#!/usr/bin/env bash
# Starts the local PostgreSQL cluster and creates role and database bellabex with the schema.
# Password from SIGNATURE_DB_PASSWORD; the database is made anew each time.
set -euo pipefail
cd "$(dirname "$0")/.."
ver=$(ls /etc/postgresql | sort -n | tail -1)
pg_ctlcluster "$ver" main start 2>/dev/null || true
su postgres -c "psql -q -v ON_ERROR_STOP=1 -p ${SIGNATURE_DB_PORT:-5432} -v pw='$SIGNATURE_DB_PASSWORD'" <<'SQL'
DROP DATABASE IF EXISTS bellabex;
DROP ROLE IF EXISTS bellabex;
CREATE ROLE bellabex LOGIN PASSWORD :'pw';
CREATE DATABASE bellabex OWNER bellabex;
SQL
PGPASSWORD="$SIGNATURE_DB_PASSWORD" psql -q -v ON_ERROR_STOP=1 -h "${SIGNATURE_DB_HOST:-localhost}" -p "${SIGNATURE_DB_PORT:-5432}" -U bellabex -d bellabex -f src/Database/schema.sql
