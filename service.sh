#!/usr/bin/env bash
# ./service.sh start : installs what is missing, builds, starts MariaDB with every db/*.sql loaded, the stand-in
#                      servers in stubs/, and serves http://127.0.0.1:8080/Service.asmx until Ctrl-C.
# ./service.sh test  : the same, then runs the tests in tests/ and prints "N passed, N failed".
# Everything it starts is stopped when it ends.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=$ROOT/.run
export LANG=C.UTF-8 LC_ALL=C.UTF-8
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

install() {
    local missing=""
    command -v mono >/dev/null || missing="$missing mono-complete"
    command -v fastcgi-mono-server4 >/dev/null || missing="$missing mono-fastcgi-server4"
    command -v nginx >/dev/null || missing="$missing nginx-light"
    command -v mariadbd >/dev/null || missing="$missing mariadb-server"
    command -v curl >/dev/null || missing="$missing curl"
    if [ -n "$missing" ]; then
        apt-get update -qq
        DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
    fi
}

build() {
    dotnet build src/App.vbproj -c Release -nologo -v q -clp:ErrorsOnly
    for proj in stubs/*/*.vbproj; do
        [ -e "$proj" ] && dotnet build "$proj" -c Release -nologo -v q -clp:ErrorsOnly
    done
    rm -rf "$RUN/site"
    mkdir -p "$RUN/site/bin"
    cp src/Service.asmx src/web.config "$RUN/site/"
    cp src/bin/Release/net48/*.dll "$RUN/site/bin/"
}

stop_all() {
    set +e
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null
    for pid in $(cat "$RUN"/*.bgpid 2>/dev/null); do kill "$pid" 2>/dev/null; done
    [ -f "$RUN/db/mysqld.pid" ] && kill "$(cat "$RUN/db/mysqld.pid")" 2>/dev/null
    sleep 1
    rm -f "$RUN"/*.bgpid
}

# Runs a program in the background, its output to RUN/NAME.log, and remembers it for stop_all.
background() {
    local name=$1; shift
    "$@" > "$RUN/$name.log" 2>&1 < /dev/null &
    echo $! > "$RUN/$name.bgpid"
}

wait_port() {
    for _ in $(seq 1 120); do
        (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
        sleep 0.5
    done
    echo "nothing answers on port $1" >&2
    return 1
}

start_db() {
    local d=$RUN/db
    rm -rf "$d"; mkdir -p "$d"
    mariadb-install-db --user=root --datadir="$d/data" --auth-root-authentication-method=normal --skip-test-db > "$d/install.log" 2>&1
    mariadbd --user=root --datadir="$d/data" --socket="$d/mysqld.sock" --pid-file="$d/mysqld.pid" \
        --bind-address=127.0.0.1 --port=3306 --skip-log-bin --log-error="$d/error.log" > "$d/stdout.log" 2>&1 < /dev/null &
    for _ in $(seq 1 60); do
        mariadb-admin --socket="$d/mysqld.sock" -uroot ping >/dev/null 2>&1 && break
        sleep 0.5
    done
    local sql="CREATE USER IF NOT EXISTS 'app'@'127.0.0.1' IDENTIFIED BY 'app'; GRANT ALL ON *.* TO 'app'@'127.0.0.1';"
    for f in db/*.sql; do
        local name; name=$(basename "$f" .sql)
        sql="$sql CREATE DATABASE IF NOT EXISTS \`$name\` CHARACTER SET utf8mb4;"
    done
    mariadb --socket="$d/mysqld.sock" -uroot -e "$sql"
    for f in db/*.sql; do
        mariadb --socket="$d/mysqld.sock" -uroot "$(basename "$f" .sql)" < "$f"
    done
    # Broker 99 trades through the stand-in stubs/TradeServer, at the address of TradeAPICenterURL in src/web.config.
    local trade_url; trade_url=$(sed -n -E 's#.*key="TradeAPICenterURL" value="(https?://[^/"]+/).*#\1#p' src/web.config)
    mariadb --socket="$d/mysqld.sock" -uroot html5 -e "INSERT INTO tbl_trans_efintrade_type (group_id, broker_id_set, broker_id_efintrade, url_path) VALUES ('2', '99', '99', '$trade_url');"
}

start_standins() {
    for dir in stubs/*/; do
        local dll; dll=$(ls "$dir"bin/Release/net48/*.exe 2>/dev/null | head -1) || true
        [ -n "$dll" ] && background "$(basename "$dir")" mono "$dll"
    done
    return 0
}

start_web() {
    background fastcgi fastcgi-mono-server4 --applications=/:"$RUN/site" --socket=tcp:127.0.0.1:9000
    mkdir -p "$RUN/nginx"
    cat > "$RUN/nginx/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx/error.log;
events { worker_connections 64; }
http {
    access_log $RUN/nginx/access.log;
    client_body_temp_path $RUN/nginx/body;
    fastcgi_temp_path $RUN/nginx/fastcgi;
    proxy_temp_path $RUN/nginx/proxy;
    uwsgi_temp_path $RUN/nginx/uwsgi;
    scgi_temp_path $RUN/nginx/scgi;
    server {
        listen 127.0.0.1:8080;
        root $RUN/site;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
CONF
    nginx -c "$RUN/nginx/nginx.conf" -p "$RUN/nginx"
    wait_port 9000
    wait_port 8080
    # The first request compiles the site: make it before anyone else does.
    curl -s -o /dev/null --max-time 120 -H 'Content-Type: application/json' -d '{"Key":"","Cmd":"","Param":""}' \
        http://127.0.0.1:8080/Service.asmx/ReturnValue || true
}

start_all() {
    install
    mkdir -p "$RUN"
    stop_all
    trap stop_all EXIT
    trap 'exit 130' INT TERM
    build
    start_db
    start_standins
    start_web
}

case "${1:-}" in
    start)
        start_all
        echo "Serving http://127.0.0.1:8080/Service.asmx (Ctrl-C stops it)"
        wait
        ;;
    test)
        start_all
        set +e
        dotnet test tests/Tests.vbproj -nologo 2>&1 | tee "$RUN/test.log"
        rc=${PIPESTATUS[0]}
        sed -n -E 's/.*Failed: +([0-9]+), Passed: +([0-9]+), Skipped: +([0-9]+).*/\2 passed, \1 failed, \3 skipped/p' "$RUN/test.log"
        exit $rc
        ;;
    *)
        echo "usage: $0 start|test" >&2
        exit 2
        ;;
esac
