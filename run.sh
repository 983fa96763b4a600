#!/usr/bin/env bash
# Starts the page: a MariaDB server of its own, the build, fastcgi-mono-server4 behind nginx.
#   bash run.sh        start and run until stopped
#   bash run.sh test   start, run the tests, stop, print "N passed, N failed"
set -eu
cd "$(dirname "$0")"
root=$(pwd)
data=$root/.data
setting() { sed -n "s/.*key=\"$1\" value=\"\([^\"]*\)\".*/\1/p" src/Web.config; }
db_port=$(setting DBPort); db_name=$(setting DBName); db_user=$(setting DBUser); db_password=$(setting DBPassword)
http_port=${HTTP_PORT:-8086}; fastcgi_port=${FASTCGI_PORT:-9086}
socket=$data/mysql.sock
pids=()
stop() { for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done; wait 2>/dev/null || true; }
trap stop EXIT
sql() { mariadb --socket="$socket" -uroot "$@"; }

mkdir -p "$data/nginx"
if [ ! -d "$data/mysql" ]; then
  mariadb-install-db --user=root --datadir="$data/mysql" >"$data/install-db.log"
fi
mariadbd --user=root --datadir="$data/mysql" --socket="$socket" --port="$db_port" --bind-address=127.0.0.1 \
  --pid-file="$data/mysql.pid" >"$data/mariadb.log" 2>&1 &
pids+=($!)
for _ in $(seq 60); do sql -e "SELECT 1" >/dev/null 2>&1 && break; sleep 1; done
sql -e "CREATE DATABASE IF NOT EXISTS \`$db_name\` CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS '$db_user'@'127.0.0.1' IDENTIFIED BY '$db_password';
  GRANT ALL ON \`$db_name\`.* TO '$db_user'@'127.0.0.1';"
sql "$db_name" < src/App_Data/schema.sql

dotnet build src/App.vbproj -nologo -v q >"$data/build.log" || { cat "$data/build.log"; exit 1; }

MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$root/src/" /socket=tcp:127.0.0.1:"$fastcgi_port" >"$data/fastcgi.log" 2>&1 &
pids+=($!)
cat >"$data/nginx/nginx.conf" <<CONF
daemon off;
pid $data/nginx/nginx.pid;
error_log $data/nginx/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $data/nginx/body;
  fastcgi_temp_path $data/nginx/fastcgi;
  proxy_temp_path $data/nginx/proxy;
  uwsgi_temp_path $data/nginx/uwsgi;
  scgi_temp_path $data/nginx/scgi;
  server {
    listen 127.0.0.1:$http_port;
    root $root/src;
    location / {
      fastcgi_pass 127.0.0.1:$fastcgi_port;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
nginx -c "$data/nginx/nginx.conf" -p "$data/nginx" &
pids+=($!)
url="http://127.0.0.1:$http_port/SearchRequestDocumentForAddInBatch.aspx"

if [ "${1:-}" != test ]; then
  echo "Serving $url?InvenID=1&StaffRoleID=2&requestFormID=RequestDocument (Ctrl-C stops)"
  wait
  exit
fi

# Tests: a second database on the same server stands for the head office's
sql -e "CREATE DATABASE IF NOT EXISTS \`${db_name}_hq\` CHARACTER SET utf8mb4; GRANT ALL ON \`${db_name}_hq\`.* TO '$db_user'@'127.0.0.1';"
sql "${db_name}_hq" < src/App_Data/schema.sql
for _ in $(seq 60); do curl -s -o /dev/null "$url" && break; sleep 1; done
set +e
APP_URL=$url DB_PORT=$db_port DB_NAME=$db_name DB_USER=$db_user DB_PASSWORD=$db_password \
  dotnet test tests/App.Tests.vbproj -nologo --logger "console;verbosity=normal" 2>&1 | tee "$data/test.log"
status=${PIPESTATUS[0]}
passed=$(grep -oE "Passed: +[0-9]+" "$data/test.log" | tail -n 1 | grep -oE "[0-9]+")
failed=$(grep -oE "Failed: +[0-9]+" "$data/test.log" | tail -n 1 | grep -oE "[0-9]+")
passed=${passed:-0}; failed=${failed:-0}
[ "$status" -eq 0 ] || [ "$failed" -gt 0 ] || failed=1
echo "$passed passed, $failed failed"
exit "$status"
