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
    pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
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
*)
    echo "usage: $0 test|start|stop" >&2; exit 2 ;;
esac
