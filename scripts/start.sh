#!/usr/bin/env bash
# Builds src/App.vbproj, then starts the site on http://127.0.0.1:8080/: MariaDB in its Oracle
# mode (the stand-in for the Oracle database) with db/schema.sql and stubs/oracle.sql loaded,
# mono-fastcgi-server4 serving src/, and nginx in front. Everything it writes goes to .run/;
# scripts/stop.sh stops it. With --fresh the database is dropped and loaded anew.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
run=$top/.run
mkdir -p "$run/nginx"
dotnet build "$top/src/App.vbproj" -nologo -v q
sql() { mariadb --no-defaults -uroot -S "$run/db.sock" "$@"; }

if [ ! -d "$run/db/mysql" ]; then
  mariadb-install-db --no-defaults --user=root --datadir="$run/db" --lower-case-table-names=1 \
    --auth-root-authentication-method=normal >"$run/db-install.log" 2>&1
fi
mariadbd --no-defaults --user=root --datadir="$run/db" --socket="$run/db.sock" --bind-address=127.0.0.1 \
  --port=3307 --sql-mode=ORACLE --lower-case-table-names=1 --pid-file="$run/db.pid" \
  --log-error="$run/db.log" &
for _ in $(seq 60); do sql -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
[ "${1:-}" = --fresh ] && sql -e 'DROP DATABASE IF EXISTS cas'
if ! sql -e 'USE cas' 2>/dev/null; then
  sql -e "CREATE DATABASE cas; CREATE USER IF NOT EXISTS cas@'127.0.0.1' IDENTIFIED BY 'cas';
          GRANT ALL ON cas.* TO cas@'127.0.0.1'"
  sql cas <"$top/db/schema.sql"
  sql cas <"$top/stubs/oracle.sql"
fi

fastcgi-mono-server4 --applications=/:"$top/src" --socket=tcp:127.0.0.1:9000 \
  --logfile="$run/fastcgi.log" >"$run/fastcgi.out" 2>&1 &
echo $! >"$run/fastcgi.pid"

cat >"$run/nginx.conf" <<CONF
user root;
pid $run/nginx.pid;
error_log $run/nginx/error.log;
events {}
http {
  access_log $run/nginx/access.log;
  client_body_temp_path $run/nginx/body;
  fastcgi_temp_path $run/nginx/fastcgi;
  proxy_temp_path $run/nginx/proxy;
  uwsgi_temp_path $run/nginx/uwsgi;
  scgi_temp_path $run/nginx/scgi;
  server {
    listen 127.0.0.1:8080;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME $top/src\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
nginx -c "$run/nginx.conf" -p "$run/nginx"
for _ in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/PFAjaxRequest.aspx && break; sleep 1; done
echo "site: http://127.0.0.1:8080/PFAjaxRequest.aspx"
