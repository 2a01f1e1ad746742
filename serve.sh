#!/bin/bash
# Starts the site at http://127.0.0.1:8080/ghcomparestock_weeklycount_summary.aspx:
# MariaDB with the database made anew from src/schema.sql and the SQL files given as arguments,
# the page built and served by fastcgi-mono-server4 (127.0.0.1:9000) behind nginx (127.0.0.1:8080).
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=/tmp/ghcompare-site
mkdir -p $RUN

mariadb-admin ping --silent >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb -e "DROP DATABASE IF EXISTS pos; CREATE DATABASE pos CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO 'pos'@'localhost';"
cat src/schema.sql "$@" | mariadb --default-character-set=utf8mb4 pos

dotnet build src/App.vbproj -nologo -v q

for p in $RUN/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true; rm -f "$p"; done
sleep 1
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:$ROOT/src /socket=tcp:127.0.0.1:9000 >$RUN/mono.log 2>&1 &
echo $! >$RUN/mono.pid
cat >$RUN/nginx.conf <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN; fastcgi_temp_path $RUN; proxy_temp_path $RUN; uwsgi_temp_path $RUN; scgi_temp_path $RUN;
  server {
    listen 127.0.0.1:8080;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
nginx -c $RUN/nginx.conf
for i in $(seq 60); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/Web.config)" != 502 ] && break
  sleep 1
done
echo "serving http://127.0.0.1:8080/ghcomparestock_weeklycount_summary.aspx"
