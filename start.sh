#!/usr/bin/env bash
# Installs what the store dashboard needs, starts PostgreSQL (loading db/schema.sql once), builds,
# and serves src/ at http://127.0.0.1:8080/ with fastcgi-mono-server4 behind nginx. Safe to run again.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
run=$root/.run
mkdir -p "$run/nginx"
export DEBIAN_FRONTEND=noninteractive

packages="mono-fastcgi-server4 nginx-light postgresql chromium"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -q
  apt-get install -y -q $packages
fi
(cd "$root/src" && npm ci --no-audit --no-fund)

service postgresql start
export PGPASSWORD=pharmacystore
if [ -z "$(runuser -u postgres -- psql -tAc "SELECT 1 FROM pg_roles WHERE rolname = 'pharmacystore'")" ]; then
  runuser -u postgres -- psql -q -c "CREATE ROLE pharmacystore LOGIN PASSWORD 'pharmacystore'" -c "CREATE DATABASE pharmacystore OWNER pharmacystore"
  psql -h localhost -U pharmacystore -q -v ON_ERROR_STOP=1 -f "$root/db/schema.sql"
fi

dotnet build "$root/src/App.vbproj" -nologo -v q

[ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
[ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
sleep 1
PATH=$root/stubs:$PATH MONO_IOMAP=all setsid nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 \
  >"$run/fastcgi.log" 2>&1 </dev/null &
echo $! >"$run/fastcgi.pid"

cat >"$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx/error.log;
events {}
http {
  include /etc/nginx/mime.types;
  access_log $run/nginx/access.log;
  client_body_temp_path $run/nginx; proxy_temp_path $run/nginx; fastcgi_temp_path $run/nginx;
  uwsgi_temp_path $run/nginx; scgi_temp_path $run/nginx;
  server {
    listen 127.0.0.1:8080;
    root $root/src;
    location ~ \.(js|css)\$ {}
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
nginx -c "$run/nginx.conf"

for _ in $(seq 120); do
  curl -fs -o /dev/null http://127.0.0.1:8080/Login.aspx && { echo "Serving http://127.0.0.1:8080/StoreHome.aspx"; exit 0; }
  sleep 1
done
echo "The site did not answer; see $run/fastcgi.log" >&2
exit 1
