#!/bin/bash
# Installs what a new machine lacks, builds the site and starts PostgreSQL, the FTP stand-in, mono's
# FastCGI server and nginx, all on 127.0.0.1. Run as root. A second run restarts what the first started.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=${EMR_RUN:-/tmp/emr-run}
PGPORT=5433; FTPPORT=2121; FCGIPORT=9000; HTTPPORT=${EMR_HTTP_PORT:-8080}

missing=""
for p in mono-complete mono-fastcgi-server4 nginx-light postgresql libgdiplus python3-pyftpdlib poppler-utils curl; do
    dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi

mkdir -p "$RUN"
for f in "$RUN"/*.pid; do [ -f "$f" ] && { kill "$(cat "$f")" 2>/dev/null || true; }; rm -f "$f"; done
[ -f "$RUN/pg/postmaster.pid" ] && su postgres -c "/usr/lib/postgresql/15/bin/pg_ctl -D $RUN/pg -m fast stop" >/dev/null || true

dotnet build "$ROOT/src/App.vbproj" -c Release -v q -nologo -clp:ErrorsOnly
if [ ! -f "$ROOT/site/Scripts/jquery.min.js" ]; then
    mkdir -p "$RUN/npm" "$ROOT/site/Scripts"
    (cd "$RUN/npm" && npm install --silent --no-audit --no-fund jquery@3 >/dev/null)
    cp "$RUN/npm/node_modules/jquery/dist/jquery.min.js" "$ROOT/site/Scripts/"
fi
cp "$ROOT/stubs/SignIn.aspx" "$ROOT/site/SignIn.aspx"
mkdir -p "$ROOT/site/Documents/Temp" "$RUN/ftp/PatientDocs"

# PostgreSQL: a fresh cluster with the schema
rm -rf "$RUN/pg"; mkdir -p "$RUN/pg"; chown postgres "$RUN/pg"
su postgres -c "/usr/lib/postgresql/15/bin/initdb -D $RUN/pg -A trust -U postgres" >/dev/null
su postgres -c "/usr/lib/postgresql/15/bin/pg_ctl -D $RUN/pg -o '-p $PGPORT -k $RUN/pg -c listen_addresses=127.0.0.1' -l $RUN/pg/log -w start" >/dev/null
psql -h 127.0.0.1 -p $PGPORT -U postgres -q -c "CREATE DATABASE emr"
psql -h 127.0.0.1 -p $PGPORT -U postgres -q -v ON_ERROR_STOP=1 -d emr -f "$ROOT/db/schema.sql" >/dev/null

nohup /usr/bin/python3 "$ROOT/stubs/ftpserver.py" "$RUN/ftp" $FTPPORT emr emr >"$RUN/ftp.log" 2>&1 &
echo $! > "$RUN/ftp.pid"
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/site" /socket=tcp:127.0.0.1:$FCGIPORT >"$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"

mkdir -p "$RUN/nginx"
cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
    access_log $RUN/nginx/access.log;
    client_body_temp_path $RUN/nginx/body; fastcgi_temp_path $RUN/nginx/fastcgi;
    proxy_temp_path $RUN/nginx/proxy; uwsgi_temp_path $RUN/nginx/uwsgi; scgi_temp_path $RUN/nginx/scgi;
    server {
        listen 127.0.0.1:$HTTPPORT;
        root $ROOT/site;
        location / {
            fastcgi_pass 127.0.0.1:$FCGIPORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
CONF
if [ -f "$RUN/nginx/nginx.pid" ]; then kill "$(cat "$RUN/nginx/nginx.pid")" 2>/dev/null || true; sleep 1; fi
nginx -c "$RUN/nginx.conf"

for i in $(seq 1 60); do
    curl -s -o /dev/null "http://127.0.0.1:$HTTPPORT/SignIn.aspx" && break
    sleep 1
done
echo "Treatment summary: http://127.0.0.1:$HTTPPORT/EMR/TeatmentSummaryPrint.aspx"
