#!/usr/bin/env bash
# Starts the site on 127.0.0.1: MariaDB with its own data folder (schema and sample data loaded on first start),
# the build, the Mono FastCGI host and nginx. `bash start.sh stop` ends them.
set -e
cd "$(dirname "$0")"
ROOT=$(pwd)
DATA=$ROOT/.data
DB_PORT=13306 FCGI_PORT=19000 WEB_PORT=18080

stop() {
  for p in nginx fcgi db; do
    [ -f "$DATA/$p.pid" ] && kill "$(cat "$DATA/$p.pid")" 2>/dev/null || true
    rm -f "$DATA/$p.pid"
  done
  sleep 1
}
stop
[ "$1" = stop ] && exit 0
mkdir -p "$DATA/nginx-tmp"

if [ ! -d "$DATA/db" ]; then
  mysql_install_db --user=root --datadir="$DATA/db" > "$DATA/install.log"
  NEW=1
fi
mariadbd --user=root --datadir="$DATA/db" --socket="$DATA/db.sock" --port=$DB_PORT --bind-address=127.0.0.1 \
  --pid-file="$DATA/mariadb.pid" > "$DATA/db.log" 2>&1 &
echo $! > "$DATA/db.pid"
for i in $(seq 60); do mariadb-admin --socket="$DATA/db.sock" ping > /dev/null 2>&1 && break; sleep 1; done
if [ -n "$NEW" ]; then
  mariadb --socket="$DATA/db.sock" -e "CREATE DATABASE inventory CHARACTER SET utf8mb4;
    CREATE USER 'inventory'@'127.0.0.1' IDENTIFIED BY 'inventory'; GRANT ALL ON inventory.* TO 'inventory'@'127.0.0.1';"
  cat src/App_Data/schema.sql src/App_Data/sample.sql | mariadb --socket="$DATA/db.sock" --default-character-set=utf8mb4 inventory
fi

dotnet build src/App.vbproj -nologo -v q > "$DATA/build.log" || { cat "$DATA/build.log"; exit 1; }

MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:$FCGI_PORT > "$DATA/fcgi.log" 2>&1 &
echo $! > "$DATA/fcgi.pid"

cat > "$DATA/nginx.conf" <<CONF
daemon off;
pid $DATA/nginx.run.pid;
error_log $DATA/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $DATA/nginx-tmp;
  fastcgi_temp_path $DATA/nginx-tmp;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
nginx -c "$DATA/nginx.conf" > "$DATA/nginx.log" 2>&1 &
echo $! > "$DATA/nginx.pid"

for i in $(seq 120); do curl -sf -o /dev/null "http://127.0.0.1:$WEB_PORT/logout.aspx" && break; sleep 1; done
PAGE="TransferDocument.aspx?LangID=2&StaffID=1&StaffRoleID=1&DocumentTypeID=3&RequestDocumentTypeID=17&InvenID=1"
echo "Sign in: http://127.0.0.1:$WEB_PORT/signin.aspx?UserName=somchai&ReturnUrl=$(python3 -c 'import sys,urllib.parse;print(urllib.parse.quote("/"+sys.argv[1],safe=""))' "$PAGE")"
echo "Page:    http://127.0.0.1:$WEB_PORT/$PAGE"
