#!/usr/bin/env bash
# Starts a local PostgreSQL (the stand-in for the Oracle server) in DATADIR on PORT and loads
# the compat functions of stubs/Oracle.DataAccess and the schema in db/*.sql into a fresh database.
# Usage: db/start.sh DATADIR PORT [keep]   (as root; the server runs as user postgres)
#        with "keep" an existing database is kept as it is.
set -e
DIR=${1:?DATADIR}; PORT=${2:?PORT}
TOP=$(cd "$(dirname "$0")/.." && pwd)
BIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
mkdir -p "$DIR"; chown postgres "$DIR"
if [ ! -f "$DIR/PG_VERSION" ]; then
  runuser -u postgres -- "$BIN/initdb" -D "$DIR" --auth=trust -E UTF8 --locale=C.UTF-8 >/dev/null
fi
if ! runuser -u postgres -- "$BIN/pg_ctl" -D "$DIR" status >/dev/null 2>&1; then
  runuser -u postgres -- "$BIN/pg_ctl" -D "$DIR" -l "$DIR/server.log" \
    -o "-p $PORT -k $DIR -c listen_addresses=127.0.0.1" -w start >/dev/null
fi
PSQL="psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $PORT -U postgres"
if [ "$3" = keep ] && $PSQL -d h0103mt -c "SELECT 1" >/dev/null 2>&1; then exit 0; fi
$PSQL -d postgres -c "DROP DATABASE IF EXISTS h0103mt" -c "DROP ROLE IF EXISTS mate" \
  -c "CREATE ROLE mate LOGIN PASSWORD 'mate'" -c "CREATE DATABASE h0103mt OWNER mate"
for f in "$TOP/stubs/Oracle.DataAccess/compat.sql" "$TOP"/db/*.sql; do
  [ -f "$f" ] && psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p "$PORT" -U mate -d h0103mt -f "$f"
done
echo "PostgreSQL on 127.0.0.1:$PORT, database h0103mt, user mate"
