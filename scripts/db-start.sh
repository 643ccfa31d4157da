#!/usr/bin/env bash
# Starts PostgreSQL (its own data folder, as the postgres user, on 127.0.0.1), makes a fresh database,
# starts the SQL Server stand-in (stubs/SqlServer) in front of it and loads the library's schema.
# Settings: RUN_DIR, PGPORT, SQLSERVER_PORT.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN_DIR=${RUN_DIR:-/tmp/appctrloffset}
PGPORT=${PGPORT:-55432}
SQLSERVER_PORT=${SQLSERVER_PORT:-14330}
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
PSQL="env PGOPTIONS=-cclient_min_messages=warning psql -q -X -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $PGPORT -U postgres"

mkdir -p "$RUN_DIR"
chmod 755 "$RUN_DIR"
if [ ! -f "$RUN_DIR/pg/PG_VERSION" ]; then
  install -d -o postgres "$RUN_DIR/pg"
  su postgres -c "$PGBIN/initdb -D $RUN_DIR/pg -A trust -U postgres -E UTF8 --locale=C.UTF-8" >"$RUN_DIR/initdb.log"
fi
if ! su postgres -c "$PGBIN/pg_ctl -D $RUN_DIR/pg status" >/dev/null 2>&1; then
  su postgres -c "$PGBIN/pg_ctl -D $RUN_DIR/pg -l $RUN_DIR/pg/server.log -w start -o '-p $PGPORT -k $RUN_DIR/pg -c listen_addresses=127.0.0.1'" >/dev/null
fi

[ -f "$RUN_DIR/sqlserver.pid" ] && kill "$(cat "$RUN_DIR/sqlserver.pid")" 2>/dev/null || true
$PSQL -d postgres -c "DROP DATABASE IF EXISTS appctrl" -c "CREATE DATABASE appctrl"

dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q -o "$RUN_DIR/sqlserver" >/dev/null
nohup dotnet "$RUN_DIR/sqlserver/SqlServer.dll" "$SQLSERVER_PORT" "Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=appctrl" \
  >"$RUN_DIR/sqlserver.log" 2>&1 &
echo $! >"$RUN_DIR/sqlserver.pid"
for _ in $(seq 1 60); do
  grep -q "stand-in on" "$RUN_DIR/sqlserver.log" 2>/dev/null && break
  sleep 0.5
done
grep -q "stand-in on" "$RUN_DIR/sqlserver.log" || { cat "$RUN_DIR/sqlserver.log"; exit 1; }
$PSQL -d appctrl -f "$ROOT/src/Schema.sql"
echo "PostgreSQL on 127.0.0.1:$PGPORT, SQL Server stand-in on 127.0.0.1:$SQLSERVER_PORT"
