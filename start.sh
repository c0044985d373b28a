#!/usr/bin/env bash
# Starts the service and its stand-ins in the background; `./start.sh stop` ends what it started.
set -u
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=/tmp/milatia
URL=http://127.0.0.1:18080/MilaTia.asmx

stop() {
  for p in nginx fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null
    rm -f "$RUN/$p.pid"
  done
}

stop_all() {
  stop
  [ -f "$RUN/postgresql.started" ] && pg_ctlcluster 15 main stop && rm -f "$RUN/postgresql.started"
}

if [ "${1:-}" = stop ]; then
  stop_all
  exit 0
fi
stop
mkdir -p "$RUN/LOG" "$RUN/ERP/GenRap" "$RUN/Zdjecia" "$RUN/nginx" "$ROOT/src/Plik_Plaski_VAT"

# Build what it starts: the service (with JK_Bibliotekax_4 and the stand-ins it references) and the SQL Server stand-in
for p in src/MilaTia.vbproj stubs/SqlServer/SqlServer.vbproj; do
  dotnet build -nologo -v q "$ROOT/$p" > "$RUN/build.log" 2>&1 || { cat "$RUN/build.log"; echo "build of $p failed"; exit 1; }
done

# PostgreSQL and the ERP's databases
pg_ctlcluster 15 main status > /dev/null 2>&1 || touch "$RUN/postgresql.started"
bash "$ROOT/stubs/SqlServer/db/load.sh" > "$RUN/load.log" 2>&1 || { cat "$RUN/load.log"; stop_all; exit 1; }

# SQL Server stand-in
(cd "$ROOT/stubs/SqlServer" && exec dotnet bin/Debug/net10.0/SqlServer.dll) > "$RUN/sqlserver.log" 2>&1 &
echo $! > "$RUN/sqlserver.pid"

# FastCGI host of the service
MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$ROOT/src" --socket=tcp:127.0.0.1:19000 \
  --logfile="$RUN/fastcgi.log" > "$RUN/fastcgi.out" 2>&1 &
echo $! > "$RUN/fastcgi.pid"

# nginx: the service on 18080, the VAT flat-file server's stand-in (stubs/vat) on 18081
cat > "$RUN/nginx/nginx.conf" <<CONF
pid $RUN/nginx.pid;
daemon off;
error_log $RUN/nginx/error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $RUN/nginx;
  server {
    listen 127.0.0.1:18080;
    client_max_body_size 50m;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_read_timeout 300;
      fastcgi_pass 127.0.0.1:19000;
    }
  }
  server {
    listen 127.0.0.1:18081;
    root $ROOT/stubs/vat;
  }
}
CONF
nginx -c "$RUN/nginx/nginx.conf" -p "$RUN/nginx" > "$RUN/nginx/out.log" 2>&1 &

for i in $(seq 1 120); do
  curl -sf -o /dev/null "$URL" && break
  sleep 1
done
curl -sf -o /dev/null "$URL" || { echo "the service did not answer at $URL (logs in $RUN)"; stop_all; exit 1; }
echo "$URL"
