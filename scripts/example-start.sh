#!/usr/bin/env bash
# Builds the library and the example, lays out the site (bin/, .ascx, Default.aspx, web.config),
# starts PostgreSQL and the SQL Server stand-in (db-start.sh) with the seed data, then Debian's
# mono-fastcgi-server4 behind nginx on 127.0.0.1, and prints the page's address.
# Settings: RUN_DIR, WEB_PORT, FASTCGI_PORT (and db-start.sh's).
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
export RUN_DIR=${RUN_DIR:-/tmp/appctrloffset}
WEB_PORT=${WEB_PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}
SITE=$RUN_DIR/site

dotnet build "$ROOT/example/Example.vbproj" -nologo -v q -o "$RUN_DIR/example-bin" >/dev/null
rm -rf "$SITE" && mkdir -p "$SITE/bin"
cp "$RUN_DIR"/example-bin/{AppCtrlOffSet,Example}.dll "$SITE/bin/"
cp "$ROOT"/src/*.ascx "$ROOT"/example/Default.aspx "$ROOT"/example/web.config "$SITE/"

"$ROOT/scripts/db-start.sh"
psql -q -X -v ON_ERROR_STOP=1 -h 127.0.0.1 -p "${PGPORT:-55432}" -U postgres -d appctrl -f "$ROOT/example/Seed.sql"

[ -f "$RUN_DIR/fastcgi.pid" ] && kill "$(cat "$RUN_DIR/fastcgi.pid")" 2>/dev/null || true
[ -f "$RUN_DIR/nginx.pid" ] && kill "$(cat "$RUN_DIR/nginx.pid")" 2>/dev/null || true
sleep 1
export MONO_IOMAP=all LANG=C.UTF-8
nohup fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" >"$RUN_DIR/fastcgi.log" 2>&1 &
echo $! >"$RUN_DIR/fastcgi.pid"
cat >"$RUN_DIR/nginx.conf" <<CONF
pid $RUN_DIR/nginx.pid;
error_log $RUN_DIR/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $RUN_DIR/nginx-body;
  fastcgi_temp_path $RUN_DIR/nginx-fastcgi;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $SITE;
    location / {
      index Default.aspx;
      fastcgi_index Default.aspx;
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_read_timeout 300;
    }
  }
}
CONF
nginx -c "$RUN_DIR/nginx.conf"
URL="http://127.0.0.1:$WEB_PORT/Default.aspx"
for _ in $(seq 1 120); do
  curl -s -o /dev/null -w "%{http_code}" "$URL" 2>/dev/null | grep -q 200 && break
  sleep 1
done
curl -s -o /dev/null -f "$URL" || { tail -n 30 "$RUN_DIR/fastcgi.log"; exit 1; }
echo "$URL"
