#!/bin/bash
# Starts the site on http://127.0.0.1:8080/: the stand-in database (MariaDB on 127.0.0.1:3306), the build of src/,
# fastcgi-mono-server4 serving /ReportPortalSDK/ and /ReportPortal/, and nginx in front. The ids of what it
# starts go to run/*.pid; `kill $(cat run/*.pid)` stops them.
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/run
mkdir -p "$RUN/nginx"

# The database: created and loaded from stubs/ReportPortal.sql only when missing.
if [ ! -e "$RUN/db/loaded" ]; then
  rm -rf "$RUN/db"
  mariadb-install-db --no-defaults --user=root --datadir="$RUN/db" >"$RUN/db-install.log"
fi
mariadbd --no-defaults --user=root --datadir="$RUN/db" --socket="$RUN/mariadb.sock" \
  --bind-address=127.0.0.1 --port=3306 >"$RUN/mariadb.log" 2>&1 &
echo $! >"$RUN/mariadb.pid"
for i in $(seq 60); do
  mariadb-admin --no-defaults --socket="$RUN/mariadb.sock" ping >/dev/null 2>&1 && break
  sleep 1
done
if [ ! -e "$RUN/db/loaded" ]; then
  mariadb --no-defaults --socket="$RUN/mariadb.sock" <stubs/ReportPortal.sql
  touch "$RUN/db/loaded"
fi

dotnet build src/ReportPortalSDK.vbproj -nologo -v q

fastcgi-mono-server4 --applications="/ReportPortalSDK:$ROOT/src,/ReportPortal:$ROOT/stubs/ReportPortal" \
  --socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"

cat >"$RUN/nginx/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
  access_log $RUN/nginx/access.log;
  client_body_temp_path $RUN/nginx/body;
  proxy_temp_path $RUN/nginx/proxy;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  uwsgi_temp_path $RUN/nginx/uwsgi;
  scgi_temp_path $RUN/nginx/scgi;
  server {
    listen 127.0.0.1:8080;
    root $ROOT;
    location / {
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
nginx -p "$RUN/nginx" -c "$RUN/nginx/nginx.conf" &
echo $! >"$RUN/nginx.pid"

URL=http://127.0.0.1:8080/ReportPortalSDK
for i in $(seq 180); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' $URL/login.aspx)" = 200 ] && break
  [ $i = 180 ] && { echo "The site did not answer; see $RUN/fastcgi.log" >&2; exit 1; }
  sleep 1
done
for page in login loginTest reportList webForm1; do echo "$URL/$page.aspx"; done
