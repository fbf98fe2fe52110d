#!/usr/bin/env bash
# Part of the Oracle stand-in: starts the PostgreSQL server behind stubs/OracleClient, as user
# postgres, with its data in a folder of its own (/var/lib/postgresql/cinema-transfer, which user
# postgres can reach wherever the project lies), on 127.0.0.1 at the port that
# config/tnsnames.ora names. Creates role cinema (password cinema) and one database per
# SERVICE_NAME, each loaded with stubs/db/oracle.sql and db/schema.sql. A second run does no harm.
set -euo pipefail
root=$(cd "$(dirname "$0")/../.." && pwd)
bin=/usr/lib/postgresql/15/bin
data=/var/lib/postgresql/cinema-transfer
tns="$root/config/tnsnames.ora"
port=$(grep -oiE 'PORT *= *[0-9]+' "$tns" | head -1 | grep -oE '[0-9]+')
as_pg() { su postgres -s /bin/bash -c "$*"; }

mkdir -p "$data"
chown postgres "$data"
chmod 700 "$data"
if [ ! -f "$data/PG_VERSION" ]; then
  as_pg "$bin/initdb -D '$data' -A trust -U postgres" >/dev/null
fi
if ! as_pg "$bin/pg_ctl -D '$data' status" >/dev/null 2>&1; then
  as_pg "$bin/pg_ctl -D '$data' -l '$data/server.log' -w -o \"-c listen_addresses=127.0.0.1 -p $port -k '$data'\" start" >/dev/null
fi

sql() { PGOPTIONS='-c client_min_messages=warning' psql -h 127.0.0.1 -p "$port" -v ON_ERROR_STOP=1 -q "$@"; }
if [ -z "$(sql -U postgres -d postgres -tAc "select 1 from pg_roles where rolname = 'cinema'")" ]; then
  sql -U postgres -d postgres -c "create role cinema login password 'cinema'"
fi
sql -U postgres -d postgres -c "alter role cinema set search_path = \"\$user\", public, pg_catalog"
for db in $(grep -oiE 'SERVICE_NAME *= *[A-Za-z0-9_]+' "$tns" | sed -E 's/.*= *//' | tr 'A-Z' 'a-z' | sort -u); do
  if [ -z "$(sql -U postgres -d postgres -tAc "select 1 from pg_database where datname = '$db'")" ]; then
    sql -U postgres -d postgres -c "create database $db owner cinema"
  fi
  sql -U postgres -d "$db" -f "$root/stubs/db/oracle.sql"
  sql -U cinema -d "$db" -f "$root/db/schema.sql"
done
echo "database stand-in on 127.0.0.1:$port"
