#!/usr/bin/env bash
# Starts the site on http://127.0.0.1:8080/, building it first: MariaDB with db/mariadb.cnf, loading db/schema.sql,
# fastcgi-mono-server4 on 127.0.0.1:9000 serving src/, and nginx with nginx.conf. "bash run.sh test" then runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
if ! mysqladmin ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    setsid mysqld_safe --defaults-extra-file="$PWD/db/mariadb.cnf" >/dev/null 2>&1 < /dev/null &
    for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql < db/schema.sql
dotnet build src
if ! pgrep -f fastcgi-mono-server4 >/dev/null; then
    setsid fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:9000 \
        >/tmp/WebService2010Only-fastcgi.log 2>&1 < /dev/null &
fi
pgrep -x nginx >/dev/null || nginx -p "$PWD" -c "$PWD/nginx.conf"
curl -sf --retry 30 --retry-connrefused --retry-all-errors --retry-delay 1 -o /dev/null http://127.0.0.1:8080/
echo "Serving http://127.0.0.1:8080/"
if [ "${1:-}" = test ]; then dotnet test tests; fi
