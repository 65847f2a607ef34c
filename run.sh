#!/usr/bin/env bash
# Builds the control and its example page, makes a fresh database and serves the example on
# loopback: PostgreSQL, the SQL Server stand-in (stubs/SqlServerStandIn) in front of it, Mono's
# ASP.NET (fastcgi-mono-server4) and nginx.
#   ./run.sh test    runs the tests, then stops what it started
#   ./run.sh start   serves the example until stopped (Ctrl+C)
set -euo pipefail
cd "$(dirname "$0")"
mode=${1:-start}
PGPORT=55432 TDSPORT=51433 FCGIPORT=59000 WEBPORT=58080   # TDSPORT is also in example/web.config

missing=""
for p in mono-complete mono-fastcgi-server4 nginx; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi

# stubs/vbnc finds Roslyn's vbc.exe in the NuGet folder.
export NUGET_PACKAGES=${NUGET_PACKAGES:-$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')}
dotnet build -nologo -v q stubs/SqlServerStandIn -o .run/standin
dotnet build -nologo -v q example

work=$(mktemp -d /tmp/uiactuc.XXXXXX)
chmod 755 "$work"
mkdir "$work/pg" && chown postgres "$work/pg" && chmod 700 "$work/pg"
pids=()
stop() {
    for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done
    runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D "$work/pg" -m fast stop >/dev/null 2>&1 || true
    rm -rf "$work"
}
trap stop EXIT
trap exit INT TERM

runuser -u postgres -- /usr/lib/postgresql/15/bin/initdb -D "$work/pg" -A trust -U postgres >/dev/null
runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D "$work/pg" -w -l "$work/pg/log" \
    -o "-p $PGPORT -k $work/pg -c listen_addresses=127.0.0.1" start >/dev/null
psql="psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $PGPORT -U postgres"
$psql -d postgres -c "CREATE DATABASE uiactuc"
for f in stubs/SqlServerStandIn/standin.sql src/schema.sql example/data.sql; do $psql -d uiactuc -f "$f"; done

dotnet .run/standin/SqlServerStandIn.dll $TDSPORT "Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=uiactuc" &
pids+=($!)
PATH="$PWD/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/site" /socket=tcp:127.0.0.1:$FCGIPORT \
    >"$work/fastcgi.log" 2>&1 &
pids+=($!)
cat >"$work/nginx.conf" <<CONF
daemon off;
pid $work/nginx.pid;
error_log $work/nginx.log;
events {}
http {
    access_log off;
    client_body_buffer_size 16m;
    client_body_temp_path $work/nb; proxy_temp_path $work/np; fastcgi_temp_path $work/nf;
    uwsgi_temp_path $work/nu; scgi_temp_path $work/ns;
    server {
        listen 127.0.0.1:$WEBPORT;
        location / {
            root $PWD/site;
            fastcgi_pass 127.0.0.1:$FCGIPORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
CONF
nginx -c "$work/nginx.conf" &
pids+=($!)

url="http://127.0.0.1:$WEBPORT/Default.aspx?year=115&month=3&acmNo=1&acmNo1=0&acmNoPrv=1&payYear=115&payNo=1&dep=D01&word=1"
for i in $(seq 1 120); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done

if [ "$mode" = test ]; then
    UIACTUC_URL="http://127.0.0.1:$WEBPORT/Default.aspx" dotnet test tests
else
    echo "Serving the example's stored payment at $url"
    wait
fi
