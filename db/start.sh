#!/usr/bin/env bash
# Installs PostgreSQL where it is missing, starts it, and loads db/schema.sql into a fresh
# database planodeturma, owned by the role planodeturma (password planodeturma).
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v pg_ctlcluster >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
[ -n "$(pg_lsclusters -h)" ] || pg_createcluster "$(ls /usr/lib/postgresql | sort -V | tail -n 1)" main >/dev/null
pg_lsclusters -h | while read -r versao nome _; do pg_ctlcluster "$versao" "$nome" start >/dev/null 2>&1 || true; done
for _ in $(seq 30); do su postgres -c "pg_isready -q" && break; sleep 1; done
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
select 'create role planodeturma login password ''planodeturma''' where not exists (select from pg_roles where rolname = 'planodeturma')\gexec
drop database if exists planodeturma with (force);
create database planodeturma owner planodeturma;
SQL
PGPASSWORD=planodeturma psql -q -v ON_ERROR_STOP=1 -h localhost -U planodeturma -d planodeturma -f schema.sql
