#!/usr/bin/env bash
# Builds the site, starts PostgreSQL with a fresh database loaded from src/App_Data/schema.sql,
# starts fastcgi-mono-server4 and nginx, and prints the page's URL. Ports are settings:
# PG_PORT (5433, as in src/web.config), FASTCGI_PORT (9000), HTTP_PORT (8080).
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
run=$root/.run
PG_PORT=${PG_PORT:-5433}
FASTCGI_PORT=${FASTCGI_PORT:-9000}
HTTP_PORT=${HTTP_PORT:-8080}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
mkdir -p "$run"

dotnet build src/App.vbproj -nologo -v quiet

# PostgreSQL refuses to run as root, so root runs it as the postgres user, in /var/tmp when that
# user cannot reach this folder.
pg=$run/pg
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
if [ "$(id -u)" = 0 ]; then
    mkdir -p "$pg" && chown postgres "$pg"
    as_pg test -w "$pg" || { pg=/var/tmp/mediware-pg-$PG_PORT; mkdir -p "$pg"; chown postgres "$pg"; }
fi
mkdir -p "$pg"
if [ ! -d "$pg/data" ]; then
    as_pg "$pgbin/initdb" -D "$pg/data" -U postgres -A trust >/dev/null
fi
as_pg "$pgbin/pg_ctl" -D "$pg/data" -l "$pg/postgres.log" -w stop -m fast >/dev/null 2>&1 || true
as_pg "$pgbin/pg_ctl" -D "$pg/data" -l "$pg/postgres.log" -w -o "-p $PG_PORT -k $pg -c listen_addresses=127.0.0.1" start >/dev/null
psql_admin() { psql -h 127.0.0.1 -p "$PG_PORT" -U postgres -v ON_ERROR_STOP=1 -q "$@"; }
psql_admin -d postgres -c "DROP DATABASE IF EXISTS mediware" -c "DROP ROLE IF EXISTS mediware" \
    -c "CREATE ROLE mediware LOGIN PASSWORD 'mediware'" -c "CREATE DATABASE mediware OWNER mediware"
psql -h 127.0.0.1 -p "$PG_PORT" -U mediware -d mediware -v ON_ERROR_STOP=1 -q -f src/App_Data/schema.sql

pkill -f "fastcgi-mono-server4.exe.*:$FASTCGI_PORT" && sleep 1 || true
MONO_IOMAP=all nohup fastcgi-mono-server4 "/applications=/:$root/src/" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" \
    >"$run/fastcgi.log" 2>&1 &

cat >"$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/nginx-body;
    fastcgi_temp_path $run/nginx-fastcgi;
    server {
        listen 127.0.0.1:$HTTP_PORT;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
        }
    }
}
CONF
pkill -f "nginx -c $run/nginx.conf" && sleep 1 || true
nginx -c "$run/nginx.conf"

url=http://127.0.0.1:$HTTP_PORT/OP/PrintConsolidateBill.aspx
for _ in $(seq 1 60); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done
echo "$url"
