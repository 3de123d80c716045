#!/usr/bin/env bash
# STAND-IN ERP database: starts PostgreSQL if it is down, creates the role and the database, and
# loads schema.sql. Usage: setup-db.sh DATABASE USER PASSWORD [--fresh]  (--fresh drops it first).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${1:-weldatix}; user=${2:-weldatix}; pass=${3:-weldatix}
pg_isready -q -h localhost || service postgresql start >/dev/null
until pg_isready -q -h localhost; do sleep 1; done
psql_() { su postgres -c "psql -v ON_ERROR_STOP=1 -qAt $*"; }
[ "$(psql_ "-c \"select 1 from pg_roles where rolname='$user'\"")" = 1 ] || psql_ "-c \"create role $user login password '$pass'\""
[ "${4:-}" = --fresh ] && psql_ "-c \"drop database if exists $db\""
if [ "$(psql_ "-c \"select 1 from pg_database where datname='$db'\"")" != 1 ]; then
    psql_ "-c \"create database $db owner $user\""
    PGPASSWORD=$pass psql -v ON_ERROR_STOP=1 -q -h localhost -U "$user" -d "$db" -f "$here/schema.sql"
fi
