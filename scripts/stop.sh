#!/bin/sh
# Stops what scripts/start.sh started: nginx, fastcgi-mono-server4, the central-service stand-in, the SMTP server and MariaDB (same SSPR_RUN_DIR).
set -u

ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=${SSPR_RUN_DIR:-$ROOT/.run}

stop_pid() {
    if [ -f "$2" ] && kill -0 "$(cat "$2")" 2>/dev/null; then
        P=$(cat "$2")
        kill "$P"
        i=0
        while kill -0 "$P" 2>/dev/null && [ $i -lt 20 ]; do i=$((i + 1)); sleep 0.5; done
        kill -0 "$P" 2>/dev/null && kill -9 "$P"
        echo "stop: $1 stopped"
    else
        echo "stop: $1 not running"
    fi
    rm -f "$2"
}

stop_pid nginx "$RUN/nginx/nginx.pid"
stop_pid fastcgi-mono-server4 "$RUN/fcgi.pid"
stop_pid "central-service stand-in" "$RUN/centralservice.pid"
stop_pid "SMTP server" "$RUN/smtp.pid"
sh "$ROOT/scripts/db-stop.sh"
