#!/bin/bash
# Starts MariaDB with the schema loaded, builds the page, and serves it with Mono's FastCGI server
# behind nginx on 127.0.0.1:$PORT (default 8080).
set -e
cd "$(dirname "$0")"
PORT=${PORT:-8080}
if ! mysqladmin -uroot ping >/dev/null 2>&1; then
  (mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 60); do mysqladmin -uroot ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -uroot < src/App_Data/schema.sql
mysql -uroot -e "CREATE USER IF NOT EXISTS pos@'127.0.0.1' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO pos@'127.0.0.1'"
dotnet build src/App.vbproj -nologo -v q
pkill -f fastcgi-mono-server4 || true
[ -f /tmp/pos-nginx.pid ] && kill "$(cat /tmp/pos-nginx.pid)" 2>/dev/null || true
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >/tmp/pos-fastcgi.log 2>&1 &
cat > /tmp/pos-nginx.conf <<CONF
pid /tmp/pos-nginx.pid;
error_log /tmp/pos-nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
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
sleep 1; nginx -c /tmp/pos-nginx.conf
URL="http://127.0.0.1:$PORT/Report_ProductDetailInFlexible.aspx"
for i in $(seq 60); do curl -sf -o /dev/null "$URL" && break; sleep 2; done
echo "$URL"
