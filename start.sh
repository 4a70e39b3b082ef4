#!/bin/bash
# Builds the site and serves it on http://127.0.0.1:8080/ (MariaDB, fastcgi-mono-server4, nginx).
# Runs until stopped (Ctrl-C or SIGTERM); stops everything it started.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
D=$ROOT/.data SRC=$ROOT/src
SQL="mariadb --no-defaults -uroot --socket=$D/mysqld.sock"
PIDS=()
stop() {
  trap - EXIT INT TERM
  for ((i=${#PIDS[@]}-1; i>=0; i--)); do kill "${PIDS[i]}" 2>/dev/null || true; wait "${PIDS[i]}" 2>/dev/null || true; done
}
trap stop EXIT
trap 'stop; exit 143' INT TERM

dotnet build "$SRC/App.vbproj" -nologo -v q
mkdir -p "$D/nginx"
if [ ! -d "$D/mariadb/mysql" ]; then
  mariadb-install-db --no-defaults --datadir="$D/mariadb" --user=root --lower-case-table-names=1 > "$D/install-db.log"
fi
mariadbd --no-defaults --user=root --datadir="$D/mariadb" --socket="$D/mysqld.sock" \
  --pid-file="$D/mariadb.pid" --log-error="$D/mariadb.err" --bind-address=127.0.0.1 --port=3407 \
  --sql-mode=ORACLE --lower-case-table-names=1 --character-set-server=utf8mb4 \
  --collation-server=utf8mb4_general_ci & PIDS+=($!)
for i in $(seq 60); do $SQL -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
$SQL -e "CREATE DATABASE IF NOT EXISTS ipdb CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
  CREATE USER IF NOT EXISTS 'ipapp'@'127.0.0.1' IDENTIFIED BY 'ipapp';
  GRANT ALL PRIVILEGES ON ipdb.* TO 'ipapp'@'127.0.0.1';"
[ -f "$SRC/App_Data/schema.sql" ] && $SQL ipdb < "$SRC/App_Data/schema.sql"
$SQL ipdb < "$ROOT/stubs/to_date.sql"

MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SRC"/ /socket=tcp:127.0.0.1:9000 \
  > "$D/fastcgi.log" 2>&1 & PIDS+=($!)
cat > "$D/nginx.conf" <<NGX
daemon off;
pid $D/nginx.pid;
error_log $D/nginx-error.log;
events {}
http {
  access_log $D/nginx-access.log;
  client_body_temp_path $D/nginx/body; fastcgi_temp_path $D/nginx/fastcgi;
  proxy_temp_path $D/nginx/proxy; uwsgi_temp_path $D/nginx/uwsgi; scgi_temp_path $D/nginx/scgi;
  server {
    listen 127.0.0.1:8080;
    root $SRC;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
NGX
nginx -p "$D/nginx" -e "$D/nginx-error.log" -c "$D/nginx.conf" & PIDS+=($!)
echo "Serving http://127.0.0.1:8080/ (stop with Ctrl-C)"
wait
