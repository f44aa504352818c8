#!/usr/bin/env bash
# Installs PostgreSQL from Debian's package where it is missing, starts it on this machine
# (127.0.0.1) and (re)creates the database coserver from src/schema.sql.
# Sourced by scripts/test.sh and scripts/example.sh, it exports DataSource, the variable from
# which the library reads its connection string.
set -euo pipefail
cd "$(dirname "${BASH_SOURCE[0]}")/.."
as_root() { if [ "$(id -u)" = 0 ]; then "$@"; else sudo "$@"; fi; }
as_postgres() { as_root su postgres -c "$*"; }
if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
    as_root apt-get update -qq
    as_root env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
version=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$version main" || as_root pg_createcluster "$version" main
pg_lsclusters -h | grep -q "^$version main .* online" || as_root pg_ctlcluster "$version" main start
as_postgres "psql -qX -v ON_ERROR_STOP=1" <<SQL
DROP DATABASE IF EXISTS coserver;
DROP ROLE IF EXISTS coserver;
CREATE ROLE coserver LOGIN PASSWORD 'coserver';
CREATE DATABASE coserver OWNER coserver;
ALTER DATABASE coserver SET datestyle TO 'ISO, MDY';
SQL
PGPASSWORD=coserver psql -qX -v ON_ERROR_STOP=1 -h 127.0.0.1 -U coserver -d coserver -f src/schema.sql
export DataSource="Host=127.0.0.1;Username=coserver;Password=coserver;Database=coserver"
# The library writes fractional numbers into its SQL as the culture's text; the database reads a decimal point.
export LC_ALL=C.UTF-8
