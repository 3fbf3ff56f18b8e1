#!/usr/bin/env bash
# Stand-in for the SQL Server that the library talks to: installs Debian's PostgreSQL where it is
# missing, starts its cluster, sets the login of the default connection setting and creates a
# fresh database from stubs/standin.sql and src/Schema.sql.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${PM_DATABASE:-pm_runtime}
if [ -z "$(ls /usr/lib/postgresql 2>/dev/null)" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
ver=$(ls /usr/lib/postgresql | sort -n | tail -n 1)
pg_lsclusters -h | grep -q "^$ver main " || pg_createcluster "$ver" main
pg_ctlcluster "$ver" main status >/dev/null 2>&1 || pg_ctlcluster "$ver" main start
psql_as_postgres() { su postgres -c "psql -X -q -v ON_ERROR_STOP=1 $*"; }
psql_as_postgres "-c \"ALTER USER postgres PASSWORD 'postgres'\""
psql_as_postgres "-c 'DROP DATABASE IF EXISTS $db WITH (FORCE)'"
psql_as_postgres "-c 'CREATE DATABASE $db'"
cat "$here/standin.sql" "$here/../src/Schema.sql" | psql_as_postgres "-d $db"
echo "database $db ready"
