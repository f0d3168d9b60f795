#!/bin/bash
# Builds, starts, stops and tests both parts on this machine (see README.md).
#   ./run.sh install   Debian packages the parts need
#   ./run.sh start     PostgreSQL, the SQL Server stand-in and both sites behind nginx
#   ./run.sh stop      stops what start started (PostgreSQL stays up)
#   ./run.sh test      builds, loads a fresh database, starts everything, runs the tests, stops
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
WEBFORM_PORT=${WEBFORM_PORT:-8081}
MANAGER_PORT=${MANAGER_PORT:-8082}
STANDIN_PORT=${STANDIN_PORT:-14330}
DB_NAME=WebForm DB_USER=webform DB_PASSWORD=wfpass01 DB_SEED=WebFormSeedKey01
export MONO_REGISTRY_PATH=$RUN/registry PATH=$ROOT/stubs:$PATH

install() {
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mono-fastcgi-server4 \
        nginx-light postgresql fonts-dejavu-core >/dev/null
}

build() {
    for p in 001_WebForm/src/WebForm.vbproj 002_WebFormManager/src/WebFormManager.vbproj \
             stubs/SqlServerStandIn/SqlServerStandIn.vbproj; do
        dotnet build "$ROOT/$p" -nologo -v q -clp:ErrorsOnly
    done
}

psql_admin() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtAc \"$1\""; }

database() { # $1 = fresh: drop and load again
    pg_ctlcluster 15 main start 2>/dev/null || true
    [ "$(psql_admin "SELECT 1 FROM pg_roles WHERE rolname='$DB_USER'")" = 1 ] ||
        psql_admin "CREATE ROLE $DB_USER LOGIN PASSWORD '$DB_PASSWORD'"
    [ "$1" = fresh ] && psql_admin "DROP DATABASE IF EXISTS \\\"$DB_NAME\\\" WITH (FORCE)"
    if [ "$(psql_admin "SELECT 1 FROM pg_database WHERE datname='$DB_NAME'")" != 1 ]; then
        psql_admin "CREATE DATABASE \\\"$DB_NAME\\\" OWNER $DB_USER ENCODING 'UTF8' TEMPLATE template0"
        PGPASSWORD=$DB_PASSWORD psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U $DB_USER -d $DB_NAME \
            -f "$ROOT/db/WebForm.sql" >/dev/null
    fi
}

reg() { # $1 = key path, then name=value pairs
    local dir="$MONO_REGISTRY_PATH/LocalMachine/$(echo "$1" | tr '\\' / | tr A-Z a-z)"; shift
    mkdir -p "$dir"
    { echo "<values>"; for kv in "$@"; do
        echo "<value name=\"${kv%%=*}\" type=\"string\">${kv#*=}</value>"; done; echo "</values>"; } > "$dir/values.xml"
}

registry() {
    # The password is stored as the project's own Crypt.EncryptTripleDES makes it.
    local enc
    enc=$(csharp -r:"$ROOT/001_WebForm/src/bin/WebForm.dll" \
        -e "print(WebForm.Crypt.EncryptTripleDES(\"$DB_SEED\", \"$DB_PASSWORD\"));")
    rm -rf "$MONO_REGISTRY_PATH"
    reg 'SOFTWARE\sample-corp.example\ENV' Label=DEV
    reg 'SOFTWARE\priralin.jp\ENV' Label=DEV
    for key in 'SOFTWARE\sample-corp.example\DB' 'SOFTWARE\priralin.jp\DB'; do
        reg "$key" DBServer=127.0.0.1 DBPort=$STANDIN_PORT DBName=$DB_NAME DBUser=$DB_USER \
            DBEncryptedSeedKey=$DB_SEED DBEncryptedPassword="$enc"
    done
}

wait_for() { # $1 = url
    for _ in $(seq 120); do
        [ "$(curl -s -o /dev/null -w '%{http_code}' "$1")" = 200 ] && return 0; sleep 1
    done
    echo "no answer from $1" >&2; return 1
}

start() {
    stop
    mkdir -p "$RUN/tmp"
    database
    registry
    STANDIN_PORT=$STANDIN_PORT nohup dotnet "$ROOT/stubs/SqlServerStandIn/bin/SqlServerStandIn.dll" \
        > "$RUN/standin.log" 2>&1 & echo $! > "$RUN/standin.pid"
    local site port n=0
    for site in 001_WebForm:$WEBFORM_PORT 002_WebFormManager:$MANAGER_PORT; do
        port=${site#*:}; site=${site%:*}; n=$((n+1))
        nohup fastcgi-mono-server4 /applications=/:"$ROOT/$site/src" /socket=tcp:127.0.0.1:$((9080+n)) \
            > "$RUN/$site.log" 2>&1 & echo $! > "$RUN/$site.pid"
    done
    cat > "$RUN/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/tmp; fastcgi_temp_path $RUN/tmp; proxy_temp_path $RUN/tmp;
    uwsgi_temp_path $RUN/tmp; scgi_temp_path $RUN/tmp;
    server {
        listen 127.0.0.1:$WEBFORM_PORT; root $ROOT/001_WebForm/src;
        location / { include /etc/nginx/fastcgi_params; fastcgi_pass 127.0.0.1:9081;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; }
    }
    server {
        listen 127.0.0.1:$MANAGER_PORT; root $ROOT/002_WebFormManager/src;
        location / { include /etc/nginx/fastcgi_params; fastcgi_pass 127.0.0.1:9082;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; }
    }
}
CONF
    nginx -p "$RUN" -c "$RUN/nginx.conf" 2>/dev/null
    wait_for "http://127.0.0.1:$WEBFORM_PORT/Home/Maintenance"
    wait_for "http://127.0.0.1:$MANAGER_PORT/Home/Maintenance"
    echo "WebForm:        http://127.0.0.1:$WEBFORM_PORT/Home/Entry"
    echo "WebFormManager: http://127.0.0.1:$MANAGER_PORT/Account/LogOn"
}

stop() {
    [ -f "$RUN/nginx.pid" ] && nginx -p "$RUN" -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
    for f in "$RUN"/*.pid; do [ -f "$f" ] && { kill "$(cat "$f")" 2>/dev/null || true; rm -f "$f"; }; done
    pkill -f "fastcgi-mono-server4.exe /applications=/:$ROOT/" 2>/dev/null || true
    sleep 1
}

case "$1" in
    install) install ;;
    build) build ;;
    start) build; start ;;
    stop) stop ;;
    test)
        build
        dotnet build "$ROOT/tests/WebForm.Tests/WebForm.Tests.vbproj" -nologo -v q -clp:ErrorsOnly
        database fresh
        start
        trap stop EXIT
        dotnet test "$ROOT/tests/WebForm.Tests/WebForm.Tests.vbproj" --no-build -nologo \
            -l "console;verbosity=normal" ;;
    *) sed -n 2,6p "$0"; exit 2 ;;
esac
