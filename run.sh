#!/bin/bash
# Builds the site, starts MariaDB with the schema and the sample data, fastcgi-mono-server4 and
# nginx on 127.0.0.1, prints the page's address and stops all of them on Ctrl-C.
# "./run.sh test" does the same on a new database of its own, runs the tests and stops.
set -e
cd "$(dirname "$0")"
DATA=$PWD/.data/${1:-run}
SOCKET=$DATA/mysqld.sock
PAGE=http://127.0.0.1:8080/ImportMaterialProductCostTableData.aspx

dotnet build src/App.vbproj -nologo -v q
if [ "$1" = test ]; then
    dotnet build tests/App.Tests.vbproj -nologo -v q
    rm -rf "$DATA"
fi
mkdir -p "$DATA" .data
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT
trap exit INT TERM

if [ ! -d "$DATA/mysql" ]; then
    mariadb-install-db --no-defaults --datadir="$DATA/mysql" --user="$(whoami)" \
        --auth-root-authentication-method=normal --skip-test-db > "$DATA/install.log"
fi
mariadbd --no-defaults --datadir="$DATA/mysql" --socket="$SOCKET" --port=3307 \
    --bind-address=127.0.0.1 --user="$(whoami)" --log-error="$DATA/mariadb.log" &
for i in $(seq 60); do
    mariadb-admin --no-defaults --socket="$SOCKET" -uroot ping > /dev/null 2>&1 && break
    sleep 1
done
mariadb --no-defaults --socket="$SOCKET" -uroot < db/schema.sql
mariadb --no-defaults --socket="$SOCKET" -uroot < db/sample.sql

fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 > "$DATA/fastcgi.log" 2>&1 &
nginx -p "$PWD/" -e .data/nginx-error.log -c nginx.conf &
for i in $(seq 120); do
    curl -sf -o /dev/null "$PAGE" && break
    sleep 1
done

if [ "$1" = test ]; then
    mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/App.Tests.dll
else
    echo "Page: $PAGE?CostGroupID=1 (products: $PAGE?CostGroupID=1&ImportType=1)"
    wait
fi
