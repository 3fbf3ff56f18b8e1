#!/usr/bin/env bash
# Stand-in for the SQL Server that the library talks to: installs Debian's PostgreSQL where it is
# missing, starts its cluster, sets the login of the default connection setting and creates a
# fresh database from stubs/standin.sql and src/Schema.sql.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${PM_DATABASE:-pm_runtime}
if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
ver=$(ls /usr/lib/postgresql/*/bin/postgres | sort -V | tail -n 1 | cut -d/ -f5)
pg_lsclusters -h | grep -q "^$ver main " || pg_createcluster "$ver" main
# Only a server that answers counts: a machine that stopped without shutting it down leaves its
# pid and socket files behind, and a server that is shutting down gets a moment to end.
for _ in $(seq 30); do
  pg_isready -q -p 5432 && break
  if ! pgrep -x postgres >/dev/null; then
    rm -f "$(pg_lsclusters -h | awk -v v="$ver" '$1 == v && $2 == "main" {print $6}')/postmaster.pid" \
      /var/run/postgresql/.s.PGSQL.5432 /var/run/postgresql/.s.PGSQL.5432.lock
    pg_ctlcluster "$ver" main start || true
  fi
  sleep 1
done
pg_isready -p 5432
psql_as_postgres() { su postgres -c "psql -X -q -v ON_ERROR_STOP=1 $*"; }
psql_as_postgres "-c \"ALTER USER postgres PASSWORD 'postgres'\""
psql_as_postgres "-c 'DROP DATABASE IF EXISTS $db WITH (FORCE)'"
psql_as_postgres "-c 'CREATE DATABASE $db'"
cat "$here/standin.sql" "$here/../src/Schema.sql" | psql_as_postgres "-d $db"
echo "database $db ready"
