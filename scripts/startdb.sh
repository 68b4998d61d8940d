#!/usr/bin/env bash
# Starts a private PostgreSQL cluster on 127.0.0.1:55432 as the postgres user (the server refuses
# root), reusing one already running there; then makes the database themeprocbs afresh from
# stubs/framework.sql and src/schema.sql, and loads the SQL files given as arguments (for example
# example/seed.sql). The connection setting (src/THEMEPROCBS.settings) points at it.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
port=55432
data=${THEMEPROCBS_PGDATA:-/var/tmp/themeprocbs-pg}
bin=$(ls -d /usr/lib/postgresql/*/bin 2>/dev/null | sort -V | tail -n 1 || true)
if [ -z "$bin" ]; then
  apt-get update -qq && apt-get install -y -qq postgresql >/dev/null
  bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
fi
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
if ! as_pg "$bin/pg_isready" -q -h 127.0.0.1 -p $port; then
  if [ ! -f "$data/PG_VERSION" ]; then
    mkdir -p "$data" && { [ "$(id -u)" != 0 ] || chown postgres "$data"; }
    as_pg "$bin/initdb" -D "$data" -U postgres --auth=trust >/dev/null
  fi
  as_pg "$bin/pg_ctl" -D "$data" -l "$data/server.log" -w -o "-p $port -k /tmp -c listen_addresses=127.0.0.1" start >/dev/null
fi
psql() { PGOPTIONS='-c client_min_messages=warning' command psql -q -X -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $port -U postgres "$@"; }
psql -d postgres -c 'DROP DATABASE IF EXISTS themeprocbs WITH (FORCE)' -c 'CREATE DATABASE themeprocbs'
psql -d themeprocbs -f "$top/stubs/framework.sql" -f "$top/src/schema.sql"
for extra in "$@"; do psql -d themeprocbs -f "$extra"; done
echo "database themeprocbs ready on 127.0.0.1:$port"
