#!/bin/sh
# Stops the private MariaDB server that scripts/db-start.sh started (same SSPR_DB_DIR). The data stays.
set -eu

ROOT=$(cd "$(dirname "$0")/.." && pwd)
DIR=${SSPR_DB_DIR:-$ROOT/.run/mysql}
SOCK=$DIR/mysqld.sock
PID=$DIR/mysqld.pid

if [ ! -f "$PID" ] || ! kill -0 "$(cat "$PID")" 2>/dev/null; then
    echo "db-stop: no server running for $DIR"
    exit 0
fi
P=$(cat "$PID")
mariadb-admin --no-defaults --protocol=socket --socket="$SOCK" --user=root shutdown 2>/dev/null || kill "$P"
i=0
while kill -0 "$P" 2>/dev/null; do
    i=$((i + 1))
    if [ $i -gt 30 ]; then
        echo "db-stop: server $P still running after 30 s" >&2
        exit 1
    fi
    sleep 1
done
echo "db-stop: stopped"
