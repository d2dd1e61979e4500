#!/usr/bin/env bash
# Starts the site: ./start.sh [port] [web root]   (defaults: 8080, ./web)
# Builds if needed, creates the database from schema.sql when it is missing, then serves the web
# root with fastcgi-mono-server4 behind nginx, both on 127.0.0.1. Ctrl-C stops both.
set -euo pipefail
cd "$(dirname "$0")"
PORT=${1:-8080}
WEB=$(realpath "${2:-web}")
[ -f web/bin/start.dll ] || dotnet build admin.slnx -nologo -v q
[ -f "$WEB/bin/start.dll" ] || cp -r web/bin "$WEB/"
DB="$WEB$(sed -n 's/^accessFilePath="\([^"]*\)".*/\1/p' "$WEB/inc/inc.config")"
if [ ! -f "$DB" ]; then
  mkdir -p "$(dirname "$DB")"
  python3 -c 'import sqlite3,sys; sqlite3.connect(sys.argv[1]).executescript(open(sys.argv[2]).read())' "$DB" "$WEB/schema.sql"
fi
RUN=$(mktemp -d)
USERLINE=""; [ "$(id -u)" = 0 ] && USERLINE="user root;"
cat > "$RUN/nginx.conf" <<CONF
$USERLINE
daemon off; pid $RUN/nginx.pid; error_log $RUN/error.log;
events {}
http {
  access_log off; client_max_body_size 50m;
  client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi; proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT; root $WEB;
    location /data/ { deny all; }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param APPL_PHYSICAL_PATH \$document_root/;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$RUN/fcgi.sock;
    }
  }
}
CONF
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$WEB" /socket=unix:"$RUN/fcgi.sock" /printlog=false > "$RUN/fastcgi.log" 2>&1 &
FCGI=$!
nginx -c "$RUN/nginx.conf" -p "$RUN" &
NGINX=$!
trap 'kill $FCGI $NGINX 2>/dev/null; rm -rf "$RUN"' EXIT INT TERM
echo "Serving $WEB at http://127.0.0.1:$PORT/ (Ctrl-C stops)"
wait
