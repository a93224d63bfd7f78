#!/usr/bin/env bash
# Starts the site on 127.0.0.1 until Ctrl-C: the SQL Server stand-in (stubs/), fastcgi-mono-server4
# serving src/, and nginx in front. PORT (default 8080) is the web port; the stand-in and the
# FastCGI server take PORT+1 and PORT+2. DATA (default .run/) holds the database and nginx's files.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
DB_PORT=${DB_PORT:-$((PORT + 1))}
FCGI_PORT=${FCGI_PORT:-$((PORT + 2))}
DATA=${DATA:-$root/.run}
mkdir -p "$DATA/nginx"
if [ -z "${NO_BUILD:-}" ]; then
  dotnet build "$root/src/App.vbproj" -nologo -v q
  dotnet build "$root/stubs/SqlServerStandIn/SqlServerStandIn.vbproj" -nologo -v q
fi
pids=()
cleanup() { trap - EXIT; kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; }
trap cleanup EXIT
trap 'exit 130' INT TERM

dotnet "$root/stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll" --port "$DB_PORT" \
  --db "$DATA/travel.db" --schema "$root/src/Database/schema.sql" &
pids+=($!)
export EW_DB_CONNECTION="Data Source=127.0.0.1,$DB_PORT;Initial Catalog=Travel_System_Centralized;User ID=travel;Password=travel"
export MONO_IOMAP=all
fastcgi-mono-server4 "/applications=/:$root/src/" "/socket=tcp:127.0.0.1:$FCGI_PORT" &
pids+=($!)
cat > "$DATA/nginx/nginx.conf" <<EOF
daemon off;
worker_processes 1;
pid $DATA/nginx/nginx.pid;
error_log $DATA/nginx/error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $DATA/nginx/body;
  fastcgi_temp_path $DATA/nginx/fastcgi;
  proxy_temp_path $DATA/nginx/proxy;
  uwsgi_temp_path $DATA/nginx/uwsgi;
  scgi_temp_path $DATA/nginx/scgi;
  server {
    listen 127.0.0.1:$PORT;
    location / {
      root $root/src;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF
nginx -c "$DATA/nginx/nginx.conf" &
pids+=($!)
echo "Site: http://127.0.0.1:$PORT/Admin/CompanyBranchadd.aspx (Ctrl-C stops it)"
wait
