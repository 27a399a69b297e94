#!/bin/sh
# Stand-in for the host's SQL Server: unless it runs already, starts PostgreSQL on loopback with its
# data in a temporary folder (as user postgres when run as root), creates the database safvd and
# loads schema.sql. PgSAFConnect's default connection string points at it.
set -e
cd "$(dirname "$0")"
pg_isready -q -h localhost && exit 0
DATA=$(mktemp -d)
AS=""
if [ "$(id -u)" = 0 ]; then chown postgres "$DATA"; AS="runuser -u postgres --"; fi
$AS initdb -A trust -U postgres -D "$DATA/db" >/dev/null
$AS pg_ctl -w -s -D "$DATA/db" -l "$DATA/log" -o "-c listen_addresses=localhost -c unix_socket_directories=$DATA" start
createdb -h localhost -U postgres safvd
psql -q -h localhost -U postgres -d safvd -v ON_ERROR_STOP=1 -f schema.sql
