#!/usr/bin/env bash
# ./shop.sh test   installs what is missing, loads the sample shop into PostgreSQL, builds and runs the tests.
# ./shop.sh start  prepares the same way, then serves src/ on http://127.0.0.1:8080/ in the background.
# ./shop.sh stop   stops the site.
set -euo pipefail
cd "$(dirname "$(readlink -f "$0")")"

install() {
    local missing=()
    for p in "$@"; do dpkg -s "$p" >/dev/null 2>&1 || missing+=("$p"); done
    if [ ${#missing[@]} -gt 0 ]; then
        apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${missing[@]}"
    fi
}

prepare() {
    install mono-devel postgresql "$@"
    # A server left from an earlier run may still be shutting down: wait for it, then start anew.
    for _ in $(seq 30); do pg_isready -q && break; pg_ctlcluster 15 main start || sleep 1; done
    runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<'SQL'
DROP DATABASE IF EXISTS shopaid;
DROP ROLE IF EXISTS shopaid;
CREATE ROLE shopaid LOGIN PASSWORD 'shopaid';
CREATE DATABASE shopaid OWNER shopaid;
SQL
    PGPASSWORD=shopaid psql -q -h 127.0.0.1 -U shopaid -d shopaid -v ON_ERROR_STOP=1 \
        -f src/App_Data/Shopaid.sql -f stubs/SampleShop.sql
    dotnet build src
}

case "${1:-}" in
test)
    prepare
    dotnet test tests/Fennoren.Tests ;;
start)
    prepare mono-fastcgi-server4 nginx-light
    mkdir -p run
    cat > run/nginx.conf <<CONF
pid $PWD/run/nginx.pid;
error_log $PWD/run/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $PWD/src;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
CONF
    # The bill file lands in run/, the FastCGI server's working folder.
    (cd run; PATH="$PWD/../stubs:$PATH" nohup fastcgi-mono-server4 /applications=/:"$PWD/../src" \
        /socket=tcp:127.0.0.1:9000 > fastcgi.log 2>&1 & echo $! > fastcgi.pid)
    nginx -c "$PWD/run/nginx.conf"
    echo "Serving http://127.0.0.1:8080/Default.aspx; stop it with $0 stop" ;;
stop)
    nginx -c "$PWD/run/nginx.conf" -s stop || true
    kill "$(cat run/fastcgi.pid)" || true ;;
*)
    echo "usage: $0 test|start|stop" >&2; exit 2 ;;
esac
