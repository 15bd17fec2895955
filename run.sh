#!/usr/bin/env bash
# ./run.sh start  builds, starts the whole stack with the sample data and serves until Ctrl-C.
# ./run.sh test   builds, starts the stack with the tests' data, runs the tests, stops it.
# The stack: PostgreSQL (as the postgres user, data in .run/), the SQL Server stand-in
# (stubs/SqlServer), fastcgi-mono-server4 (/UI.Voucher.Web -> src/, /Reports -> stubs/Reports/)
# and nginx on 127.0.0.1. Every process started is stopped by its id on exit.
set -euo pipefail
top=$(cd "$(dirname "$0")" && pwd)
run=$top/.run
PG_PORT=${PG_PORT:-15432}
TDS_PORT=14330 # the port of the connection string in src/Web.config
FCGI_PORT=${FCGI_PORT:-19000}
HTTP_PORT=${HTTP_PORT:-8080}
PG_BIN=$(ls -d /usr/lib/postgresql/*/bin | tail -1)
pids=()

build() {
    for p in src/UIVoucherWeb.vbproj stubs/SignIn/SignIn.vbproj stubs/Reports/Reports.vbproj stubs/SqlServer/SqlServer.vbproj; do
        out=$(dotnet build -nologo -v q "$top/$p" 2>&1) || { echo "$out"; echo "build of $p failed"; exit 1; }
    done
}

stop() {
    for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done
    [ -f "$run/pg/data/postmaster.pid" ] && runuser -u postgres -- "$PG_BIN/pg_ctl" -D "$run/pg/data" -m fast stop >/dev/null 2>&1 || true
}

wait_for() { # command, what
    for _ in $(seq 1 120); do eval "$1" >/dev/null 2>&1 && return 0; sleep 0.5; done
    echo "$2 did not start"; exit 1
}

start() { # data files for the database
    rm -rf "$run" && mkdir -p "$run/pg" "$run/nginx"
    chown postgres "$run/pg"
    runuser -u postgres -- "$PG_BIN/initdb" -D "$run/pg/data" -A trust -U postgres -E UTF8 --locale=C.UTF-8 >/dev/null
    runuser -u postgres -- "$PG_BIN/pg_ctl" -D "$run/pg/data" -o "-p $PG_PORT -k $run/pg -h 127.0.0.1" -l "$run/pg/log" -w start >/dev/null
    dotnet "$top/stubs/SqlServer/bin/SqlServer.dll" "$TDS_PORT" "Host=127.0.0.1;Port=$PG_PORT;Username=postgres;Database=postgres" \
        "$top/src/App_Data/schema.sql" "$@" > "$run/sqlserver.log" 2>&1 &
    pids+=($!)
    wait_for "grep -q ready '$run/sqlserver.log'" "the SQL Server stand-in (see $run/sqlserver.log)"
    fastcgi-mono-server4 "/applications=/UI.Voucher.Web:$top/src/,/Reports:$top/stubs/Reports/" "/socket=tcp:127.0.0.1:$FCGI_PORT" \
        > "$run/fastcgi.log" 2>&1 &
    pids+=($!)
    cat > "$run/nginx/nginx.conf" <<CONF
daemon off;
pid $run/nginx/nginx.pid;
error_log $run/nginx/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/nginx; fastcgi_temp_path $run/nginx; proxy_temp_path $run/nginx;
    server {
        listen 127.0.0.1:$HTTP_PORT;
        charset utf-8;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
    nginx -c "$run/nginx/nginx.conf" &
    pids+=($!)
    wait_for "curl -sf -o /dev/null http://127.0.0.1:$HTTP_PORT/UI.Voucher.Web/Default.aspx?MenuID=1" "the web server (see $run/fastcgi.log)"
}

trap stop EXIT
cd "$top"
case "${1:-}" in
start)
    build
    start "$top/stubs/sample-data.sql"
    echo "Open http://127.0.0.1:$HTTP_PORT/UI.Voucher.Web/Default.aspx?MenuID=1 (Ctrl-C stops)"
    trap 'exit 0' INT TERM
    wait "${pids[0]}"
    ;;
test)
    build
    start "$top"/tests/data/*.sql
    dotnet test "$top/tests/UIVoucherWeb.Tests.vbproj" -nologo 2>&1 | tee "$run/test.log"
    status=${PIPESTATUS[0]}
    sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' "$run/test.log" | tail -1
    exit "$status"
    ;;
*)
    echo "usage: $0 start|test"; exit 2 ;;
esac
