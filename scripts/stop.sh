#!/usr/bin/env bash
# Stops what example-start.sh and db-start.sh started: nginx, the FastCGI server, the SQL Server
# stand-in and PostgreSQL.
RUN_DIR=${RUN_DIR:-/tmp/appctrloffset}
for name in nginx fastcgi sqlserver; do
  [ -f "$RUN_DIR/$name.pid" ] && kill "$(cat "$RUN_DIR/$name.pid")" 2>/dev/null
  rm -f "$RUN_DIR/$name.pid"
done
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
[ -f "$RUN_DIR/pg/PG_VERSION" ] && su postgres -c "$PGBIN/pg_ctl -D $RUN_DIR/pg -m fast stop" >/dev/null 2>&1
exit 0
