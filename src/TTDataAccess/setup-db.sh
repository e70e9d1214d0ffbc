#!/usr/bin/env bash
# Starts the PostgreSQL 15 cluster when it is down, creates role and database ralvotro when
# missing, and loads the schema RALVOTRO.sql. Run as root.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -q && apt-get install -y -q postgresql
fi
pg_lsclusters 15 main | grep -q online || pg_ctlcluster 15 main start
as_postgres() { runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 -tAc "$1"; }
as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'ralvotro'" | grep -q 1 ||
    as_postgres "CREATE ROLE ralvotro LOGIN PASSWORD 'ralvotro'"
as_postgres "SELECT 1 FROM pg_database WHERE datname = 'ralvotro'" | grep -q 1 ||
    as_postgres "CREATE DATABASE ralvotro OWNER ralvotro"
PGPASSWORD=ralvotro PGOPTIONS="-c client_min_messages=warning" psql -h localhost -U ralvotro -d ralvotro -v ON_ERROR_STOP=1 -q -f RALVOTRO.sql
