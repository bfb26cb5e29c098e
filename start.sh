#!/usr/bin/env bash
# Installs what is missing, builds the site and serves it at http://127.0.0.1:8080/WebForm1.aspx.
set -e
root=$(cd "$(dirname "$0")" && pwd)
run=$root/run
if ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null || ! command -v mcs >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-runtime libmono-system-web4.0-cil mono-mcs mono-fastcgi-server4 nginx postgresql
fi
service postgresql start
if ! runuser -u postgres -- psql -lqt | grep -qw Test_DataBase; then
  runuser -u postgres -- createuser -s root 2>/dev/null || true
  createdb -h /var/run/postgresql Test_DataBase
  psql -h /var/run/postgresql -d Test_DataBase -q -v ON_ERROR_STOP=1 -f "$root/src/Test_DataBase.sql"
fi
dotnet build "$root/src" -nologo -v q
dotnet build "$root/stubs/SqlServer" -nologo -v q
mkdir -p "$run"
pkill -f "nginx -c $run/" || true
pkill -f "applications=/:$root/src" || true
pkill -f "$root/stubs/SqlServer/bin" || true
sleep 1
cat > "$run/nginx.conf" <<CONF
user root;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  client_max_body_size 10m;
  server {
    listen 127.0.0.1:8080;
    root $root/src;
    location / {
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
cd "$run"
setsid dotnet "$root/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "Host=/var/run/postgresql" </dev/null >sqlserver.log 2>&1 &
setsid fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 </dev/null >fastcgi.log 2>&1 &
nginx -c "$run/nginx.conf" </dev/null >>"$run/nginx.log" 2>&1
for i in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/WebForm1.aspx && echo "Serving http://127.0.0.1:8080/WebForm1.aspx" && exit 0
  sleep 1
done
echo "The site did not answer; see $run/fastcgi.log" >&2
exit 1
