#!/usr/bin/env bash
# Builds and starts the program on this machine: PostgreSQL with db/schema.sql and db/data.sql,
# the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433, fastcgi-mono-server4 on src/ and
# nginx on 127.0.0.1:8080. Run again, it stops what it started before and starts afresh.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=/tmp/uiactprodapply
pgport=55432

need=()
command -v curl >/dev/null || need+=(curl)
command -v mcs >/dev/null || need+=(mono-devel)
command -v fastcgi-mono-server4 >/dev/null || need+=(mono-fastcgi-server4)
command -v nginx >/dev/null || [ -x /usr/sbin/nginx ] || need+=(nginx-light)
ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1 || need+=(postgresql)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}"
fi
export PATH="$(ls -d /usr/lib/postgresql/*/bin | tail -n 1):/usr/sbin:$PATH"

dotnet build "$here/src/UIActProdApplyWeb.vbproj" -nologo -v q -clp:ErrorsOnly
dotnet build "$here/stubs/SqlServer/SqlServer.vbproj" -nologo -v q -clp:ErrorsOnly -o "$run/stub"

# Stop what an earlier start left running.
[ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
for f in stub fastcgi; do [ -f "$run/$f.pid" ] && kill "$(cat "$run/$f.pid")" 2>/dev/null || true; done
as=()
if [ "$(id -u)" = 0 ]; then
  id postgres >/dev/null 2>&1 || useradd --system postgres
  as=(runuser -u postgres --)
fi
[ -f "$run/pg/postmaster.pid" ] && "${as[@]}" pg_ctl -D "$run/pg" -m fast stop || true
sleep 1

mkdir -p "$run"
chmod 755 "$run"
rm -rf "$run/pg"
mkdir -p "$run/pg"
[ "$(id -u)" = 0 ] && chown postgres "$run/pg"
"${as[@]}" initdb -D "$run/pg" -E UTF8 --locale=C.UTF-8 -A trust -U postgres >"$run/initdb.log"
"${as[@]}" pg_ctl -D "$run/pg" -l "$run/pg/server.log" -w \
  -o "-p $pgport -k $run/pg -c listen_addresses=127.0.0.1" start >/dev/null
psql="psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $pgport -U postgres"
$psql -d postgres -c "CREATE DATABASE act ENCODING 'UTF8' TEMPLATE template0"
$psql -d act -f "$here/db/schema.sql"
$psql -d act -f "$here/db/data.sql"

setsid nohup dotnet "$run/stub/SqlServer.dll" 1433 "Host=127.0.0.1;Port=$pgport;Username=postgres;Database=act" \
  >"$run/stub.log" 2>&1 & echo $! >"$run/stub.pid"
# /alt serves the same application with ShowCodeStyle 1 and OverBudgetSaveFlag 1, for the tests.
rm -rf "$run/alt" && mkdir -p "$run/alt"
ln -s "$here/src/bin" "$here/src/Default.aspx" "$here/src/Visa.ascx" "$run/alt/"
sed -e 's/"ShowCodeStyle" value="0"/"ShowCodeStyle" value="1"/' \
    -e 's/"OverBudgetSaveFlag" value="0"/"OverBudgetSaveFlag" value="1"/' "$here/src/Web.config" >"$run/alt/Web.config"
setsid nohup fastcgi-mono-server4 /applications=/:"$here/src",/alt:"$run/alt" /socket=tcp:127.0.0.1:9000 \
  >"$run/fastcgi.log" 2>&1 & echo $! >"$run/fastcgi.pid"

cat >"$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/nginx-body;
  fastcgi_temp_path $run/nginx-fastcgi;
  proxy_temp_path $run/nginx-proxy;
  uwsgi_temp_path $run/nginx-uwsgi;
  scgi_temp_path $run/nginx-scgi;
  server {
    listen 127.0.0.1:8080;
    root $here/src;
    index Default.aspx;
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

for i in $(seq 1 120); do
  code=$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:8080/Default.aspx" || true)
  [ "$code" = 200 ] && break
  sleep 1
done
[ "$code" = 200 ] || { echo "the page did not answer (HTTP $code); logs in $run"; exit 1; }
echo "Running: http://127.0.0.1:8080/Default.aspx?year=2026&month=3&no=1&dep=D01&word=W001"
