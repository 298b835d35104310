#!/usr/bin/env bash
# The dialysis appointment page on this machine: bash site.sh start | stop | test | install
#   start: installs what is missing, starts PostgreSQL (role, database and db/schema.sql on first use),
#          builds, serves the site (fastcgi-mono-server4 behind nginx) and prints the page's address.
#   install: only the install.
#   test:  the same without the install, then the tests; stops what it started; ends with "N passed, N failed".
set -eu
cd "$(dirname "$0")"
ROOT=$PWD
PORT=${PORT:-8080}            # nginx on 127.0.0.1: the address users open
FCGI_PORT=${FCGI_PORT:-9000}  # fastcgi-mono-server4 on 127.0.0.1, behind nginx
RUN=$ROOT/.run                # nginx config, pid files and logs
DB=dialysis                   # database, role and password: as in Web.config's AppDB

install() {
    local need="" p
    for p in mono-complete mono-fastcgi-server4 nginx-light postgresql; do
        dpkg -s $p >/dev/null 2>&1 || need="$need $p"
    done
    [ -z "$need" ] || { apt-get update -q && apt-get install -y -q $need; }
    [ -f node_modules/jquery/dist/jquery.min.js ] || npm install --prefix "$ROOT" --no-save --no-package-lock jquery@4.0.0
}

database() {
    local v sql="su postgres -c"
    v=$(ls /etc/postgresql | sort -V | tail -n 1)
    if ! pg_ctlcluster "$v" main status >/dev/null 2>&1; then
        pg_ctlcluster "$v" main start
        PG_STARTED=$v
    fi
    $sql "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = '$DB'\"" | grep -q 1 ||
        $sql "psql -qc \"CREATE ROLE $DB LOGIN PASSWORD '$DB'\""
    if ! $sql "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = '$DB'\"" | grep -q 1; then
        $sql "createdb -O $DB $DB"
        PGPASSWORD=$DB psql -h 127.0.0.1 -U $DB -d $DB -q -v ON_ERROR_STOP=1 -f db/schema.sql
    fi
}

serve() {
    stop
    dotnet build src/App.vbproj -nologo -v q
    mkdir -p "$RUN"
    cat > "$RUN/nginx.conf" <<EOF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN; proxy_temp_path $RUN; fastcgi_temp_path $RUN; uwsgi_temp_path $RUN; scgi_temp_path $RUN;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
EOF
    # stubs/ first on the PATH: its vbnc compiles the VB pages
    PATH="$ROOT/stubs:$PATH" setsid fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:$FCGI_PORT </dev/null >"$RUN/mono.log" 2>&1 &
    echo $! > "$RUN/mono.pid"
    nginx -c "$RUN/nginx.conf"
    local i
    for i in $(seq 120); do
        curl -sf -o /dev/null "http://127.0.0.1:$PORT/stubs/Login.aspx" && break
        sleep 1
    done
    echo "http://127.0.0.1:$PORT/src/DL_DialysisAppoinmentHome.aspx"
}

stop() {
    [ ! -f "$RUN/nginx.pid" ] || nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
    [ ! -f "$RUN/mono.pid" ] || kill -- -"$(cat "$RUN/mono.pid")" 2>/dev/null || true
    rm -f "$RUN/nginx.pid" "$RUN/mono.pid"
}

run_tests() {
    PG_STARTED=""
    database
    serve
    local rc=0 counts
    SITE_URL=http://127.0.0.1:$PORT SITE_ROOT=$ROOT dotnet test tests -nologo 2>&1 | tee "$RUN/test.log" || rc=1
    stop
    [ -z "$PG_STARTED" ] || pg_ctlcluster "$PG_STARTED" main stop
    counts=$(grep -oE 'Failed: +[0-9]+, Passed: +[0-9]+' "$RUN/test.log" | tail -n 1 | tr -s ' ')
    if [ -z "$counts" ]; then echo "0 passed, 1 failed"; return 1; fi
    set -- $counts
    echo "${4%,} passed, ${2%,} failed"
    return $rc
}

case "${1:-}" in
    start) install; database; serve ;;
    stop) stop ;;
    test) run_tests ;;
    install) install ;;
    *) echo "usage: bash site.sh start | stop | test | install" >&2; exit 2 ;;
esac
