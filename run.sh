#!/usr/bin/env bash
# Builds the site and serves it on 127.0.0.1 with its own MariaDB, the Mono FastCGI server and nginx.
#   ./run.sh start   build, create and fill the database where it is missing, start the servers
#   ./run.sh test    start as above, run the tests, stop what was started
#   ./run.sh stop    stop the servers
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
run=$root/.run
DB_PORT=3307
FCGI_PORT=9000
WEB_PORT=${WEB_PORT:-8080}
SITE=http://127.0.0.1:$WEB_PORT/

db() { mariadb --socket="$run/db.sock" "$@"; }

start_db() {
    [ -d "$run/db/mysql" ] || mariadb-install-db --datadir="$run/db" --user=root >"$run/db-install.log"
    mariadbd --datadir="$run/db" --user=root --bind-address=127.0.0.1 --port=$DB_PORT \
        --socket="$run/db.sock" --pid-file="$run/db.pid" --log-error="$run/db.log" &
    for _ in $(seq 60); do mariadb-admin --socket="$run/db.sock" ping >/dev/null 2>&1 && break; sleep 0.5; done
    if ! db -e "USE inventory" 2>/dev/null; then
        db -e "CREATE DATABASE inventory CHARACTER SET utf8mb4;
               CREATE OR REPLACE USER 'inventory'@'127.0.0.1' IDENTIFIED BY 'inventory';
               GRANT ALL ON inventory.* TO 'inventory'@'127.0.0.1';"
        db inventory <db/schema.sql
        db inventory <db/sample.sql
    fi
}

start_web() {
    mkdir -p "$run/nginx"
    cat >"$run/nginx.conf" <<CONF
user root;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/nginx;
    fastcgi_temp_path $run/nginx;
    proxy_temp_path $run/nginx;
    uwsgi_temp_path $run/nginx;
    scgi_temp_path $run/nginx;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $root/src;
        location = / { return 302 /stubs/SignIn.aspx; }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
    MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:$FCGI_PORT \
        /logfile="$run/fastcgi.log" >"$run/fastcgi.out" 2>&1 &
    echo $! >"$run/fastcgi.pid"
    nginx -p "$run" -c "$run/nginx.conf"
    for _ in $(seq 120); do
        curl -sf -o /dev/null "${SITE}stubs/SignIn.aspx" && return 0
        sleep 1
    done
    echo "the site did not answer at $SITE" >&2
    return 1
}

start() {
    dotnet build src/App.vbproj -nologo -v q
    mkdir -p "$run"
    start_db
    start_web
    echo "Open ${SITE}stubs/SignIn.aspx to sign in (stand-in) and reach the request page."
}

stop() {
    [ -f "$run/nginx.pid" ] && nginx -p "$run" -c "$run/nginx.conf" -s stop 2>/dev/null || true
    [ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
    mariadb-admin --socket="$run/db.sock" shutdown 2>/dev/null || true
    rm -f "$run/fastcgi.pid" "$run/nginx.pid"
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    test)
        trap stop EXIT
        start
        SITE_URL=$SITE DB_PORT=$DB_PORT dotnet test tests/Tests.vbproj
        ;;
    *) echo "usage: $0 start|test|stop" >&2; exit 2 ;;
esac
