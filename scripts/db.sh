#!/bin/bash
# Brings up the PostgreSQL database that stands in for SQL Server: installs PostgreSQL from Debian's
# packages if missing, runs the cluster on 127.0.0.1:5432, recreates role and database obrivia and
# loads db/*.sql in name order. Run as root; safe to run again (the database is recreated each time).
set -e
cd "$(dirname "$0")/.."

if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1 || ! command -v pg_ctlcluster >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
V=$(ls /usr/lib/postgresql | sort -n | tail -1)

as_postgres() { (cd / && runuser -u postgres -- "$@"); }

[ -d "/etc/postgresql/$V/main" ] || pg_createcluster "$V" main

conf="/etc/postgresql/$V/main/conf.d/obrivia.conf"
wanted="listen_addresses = '127.0.0.1'
port = 5432"
if [ "$(cat "$conf" 2>/dev/null)" != "$wanted" ]; then
    echo "$wanted" > "$conf"
    pg_ctlcluster "$V" main status >/dev/null 2>&1 && pg_ctlcluster "$V" main restart
fi
pg_ctlcluster "$V" main status >/dev/null 2>&1 || pg_ctlcluster "$V" main start
for i in $(seq 30); do pg_isready -q -h 127.0.0.1 -p 5432 && break; sleep 1; done

psql_admin() { as_postgres psql -v ON_ERROR_STOP=1 -q -p 5432 "$@"; }
if [ "$(psql_admin -tAc "select 1 from pg_roles where rolname = 'obrivia'")" != 1 ]; then
    psql_admin -c "create role obrivia"
fi
psql_admin -c "alter role obrivia login password 'obrivia'"
PGOPTIONS=--client-min-messages=warning as_postgres dropdb -p 5432 --if-exists --force obrivia
as_postgres createdb -p 5432 -O obrivia -E UTF8 -T template0 -l C obrivia

export PGPASSWORD=obrivia PGCLIENTENCODING=UTF8
for f in $(LC_ALL=C ls db/*.sql); do
    echo "loading $f"
    psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -p 5432 -U obrivia -d obrivia -f "$f"
done
