#!/usr/bin/env bash
# Stand-in set-up: the local PostgreSQL server that is the one database behind all three classes
# here (directly over ODBC, through the OLE DB stand-in and through the SQL Server stand-in).
# Installs what is missing, starts the cluster, creates role and database backend (password
# backend) and loads ibmi.sql. Safe to run twice; run it as root.
set -euo pipefail
cd "$(dirname "$0")"

missing=""
for p in postgresql unixodbc odbc-postgresql; do
  dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi

if [ -z "$(pg_lsclusters -h)" ]; then
  pg_createcluster "$(ls /usr/lib/postgresql | sort -V | tail -n 1)" main
fi
pg_lsclusters -h | while read -r version cluster _; do
  pg_ctlcluster "$version" "$cluster" status >/dev/null || pg_ctlcluster "$version" "$cluster" start
done
for attempt in $(seq 60); do runuser -u postgres -- pg_isready -q && break; sleep 1; done

as_postgres() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -tAc "$1"; }
[ "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'backend'")" = 1 ] ||
  as_postgres "CREATE ROLE backend LOGIN PASSWORD 'backend'"
[ "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'backend'")" = 1 ] ||
  as_postgres "CREATE DATABASE backend OWNER backend"

PGPASSWORD=backend PGOPTIONS="-c client_min_messages=warning" psql -h localhost -U backend -d backend -v ON_ERROR_STOP=1 -q -f ibmi.sql
