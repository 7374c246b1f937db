#!/bin/sh
# Starts a private MariaDB server for SSPR on 127.0.0.1 and loads src/App_Data/SSPR.sql into a fresh database.
# Safe to run again: a running server is reused, the database is dropped and loaded anew each time.
# Settings (environment):
#   SSPR_DB_DIR       folder for data, socket, pid and log   (default <repo>/.run/mysql)
#   SSPR_DB_PORT      TCP port on 127.0.0.1                   (default 3307)
#   SSPR_DB_NAME      database name                           (default sspr)
#   SSPR_DB_USER      user the site connects as               (default sspr)
#   SSPR_DB_PASSWORD  that user's password                    (default sspr-dev)
#   SSPR_DB_SQL       SQL file to load                        (default <repo>/src/App_Data/SSPR.sql)
# Stop it with scripts/db-stop.sh (same SSPR_DB_DIR).
set -eu

ROOT=$(cd "$(dirname "$0")/.." && pwd)
DIR=${SSPR_DB_DIR:-$ROOT/.run/mysql}
PORT=${SSPR_DB_PORT:-3307}
NAME=${SSPR_DB_NAME:-sspr}
USR=${SSPR_DB_USER:-sspr}
PW=${SSPR_DB_PASSWORD:-sspr-dev}
SQL=${SSPR_DB_SQL:-$ROOT/src/App_Data/SSPR.sql}

OSUSER=$(id -un)

mkdir -p "$DIR"
DIR=$(cd "$DIR" && pwd)
DATA=$DIR/data
SOCK=$DIR/mysqld.sock
PID=$DIR/mysqld.pid
LOG=$DIR/mysqld.log

client() {
    mariadb --no-defaults --protocol=socket --socket="$SOCK" --user=root "$@"
}

running() {
    [ -f "$PID" ] && kill -0 "$(cat "$PID")" 2>/dev/null &&
        mariadb-admin --no-defaults --protocol=socket --socket="$SOCK" --user=root ping >/dev/null 2>&1
}

if ! running; then
    if [ ! -d "$DATA/mysql" ]; then
        echo "db-start: initialising $DATA"
        mariadb-install-db --no-defaults --datadir="$DATA" --user="$OSUSER" \
            --auth-root-authentication-method=normal --skip-test-db >"$DIR/install.log" 2>&1 || {
            cat "$DIR/install.log" >&2
            exit 1
        }
    fi
    echo "db-start: starting mariadbd on 127.0.0.1:$PORT"
    # MySql.Data 6.9 needs the old utf8 name and non-NULL collation ids.
    setsid mariadbd --no-defaults --datadir="$DATA" --socket="$SOCK" --pid-file="$PID" --log-error="$LOG" \
        --user="$OSUSER" --bind-address=127.0.0.1 --port="$PORT" --skip-name-resolve --skip-log-bin \
        --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
        --old-mode=UTF8_IS_UTF8MB3,NO_NULL_COLLATION_IDS </dev/null >>"$LOG" 2>&1 &
    i=0
    until running; do
        i=$((i + 1))
        if [ $i -gt 60 ]; then
            echo "db-start: server did not answer within 60 s; see $LOG" >&2
            tail -n 20 "$LOG" >&2 || true
            exit 1
        fi
        sleep 1
    done
fi

echo "db-start: creating database $NAME and user $USR"
client <<EOF
DROP DATABASE IF EXISTS \`$NAME\`;
CREATE DATABASE \`$NAME\` CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS '$USR'@'127.0.0.1' IDENTIFIED BY '$PW';
CREATE USER IF NOT EXISTS '$USR'@'localhost' IDENTIFIED BY '$PW';
ALTER USER '$USR'@'127.0.0.1' IDENTIFIED BY '$PW';
ALTER USER '$USR'@'localhost' IDENTIFIED BY '$PW';
GRANT ALL PRIVILEGES ON \`$NAME\`.* TO '$USR'@'127.0.0.1';
GRANT ALL PRIVILEGES ON \`$NAME\`.* TO '$USR'@'localhost';
FLUSH PRIVILEGES;
EOF

echo "db-start: loading $SQL"
client "$NAME" <"$SQL"
echo "db-start: ready: server=127.0.0.1 port=$PORT database=$NAME user=$USR"
