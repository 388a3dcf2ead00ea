#!/usr/bin/env bash
# bash run.sh start: installs what is missing, starts MariaDB, loads db/schema.sql, builds src/App.vbproj into src/bin/
# and serves the site at http://127.0.0.1:8080/ (fastcgi-mono-server4 behind nginx) until stopped.
# bash run.sh test: the same, then runs the tests in tests/ against the served site and stops it.
set -e
cd "$(dirname "$0")"
for cmd in mono fastcgi-mono-server4 nginx mariadbd curl; do
  command -v $cmd >/dev/null || need=1
done
if [ -n "$need" ]; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mono-fastcgi-server4 nginx-light mariadb-server curl
fi
service mariadb start
mysql < db/schema.sql
dotnet build src/App.vbproj
pkill -f fastcgi-mono-server4 || true
nginx -s stop -c /tmp/backoffice-nginx.conf 2>/dev/null || true
cat > /tmp/backoffice-nginx.conf <<CONF
events {}
pid /tmp/backoffice-nginx.pid;
http {
  server {
    listen 127.0.0.1:8080;
    root $PWD/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
nginx -c /tmp/backoffice-nginx.conf
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
trap 'kill $! 2>/dev/null; nginx -s stop -c /tmp/backoffice-nginx.conf' EXIT
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/LinkOtherSystemReports/Report_VD_LogReport.aspx && break; sleep 1; done
if [ "$1" = test ]; then
  dotnet test tests/Tests.vbproj
else
  echo "Serving http://127.0.0.1:8080/LinkOtherSystemReports/Report_VD_LogReport.aspx"
  wait
fi
