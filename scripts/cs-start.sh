#!/bin/sh
# Builds the central-service stand-in (stubs/CentralService) and starts it in the background. It listens on 127.0.0.1
# at the port of the Config row CentralServerPort, so the database of scripts/db-start.sh must be up first; it sends
# the alert e-mails to the SMTP server of the Config rows EmailSmtpHost/EmailSmtpPort (started by scripts/start.sh).
# Safe to run again: a stand-in started before (pid file) is stopped and the new build started.
# Settings (environment):
#   SSPR_DB_PORT, SSPR_DB_NAME, SSPR_DB_USER, SSPR_DB_PASSWORD   as for scripts/db-start.sh
#   SSPR_DIRECTORY_FILE  accounts file of the directory stand-in   (default <repo>/src/App_Data/directory.txt)
#   SSPR_RUN_DIR         folder for its pid file and log            (default <repo>/.run)
# Its log, one line per request: <run dir>/centralservice.log. Stop it: kill "$(cat <run dir>/centralservice.pid)"
set -eu

ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=${SSPR_RUN_DIR:-$ROOT/.run}
export SSPR_DIRECTORY_FILE="${SSPR_DIRECTORY_FILE:-$ROOT/src/App_Data/directory.txt}"
export DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1

mkdir -p "$RUN"
PID=$RUN/centralservice.pid
LOG=$RUN/centralservice.log

dotnet build "$ROOT/stubs/CentralService/CentralService.vbproj" -nologo -v quiet -clp:ErrorsOnly

if [ -f "$PID" ] && kill -0 "$(cat "$PID")" 2>/dev/null; then
    echo "cs-start: stopping the stand-in started before (pid $(cat "$PID"))"
    kill "$(cat "$PID")"
    sleep 1
fi

echo "cs-start: starting the central-service stand-in (accounts file $SSPR_DIRECTORY_FILE)"
setsid mono "$ROOT/stubs/CentralService/bin/CentralService.exe" </dev/null >"$LOG" 2>&1 &
echo $! >"$PID"

i=0
until grep -q "listening on" "$LOG" 2>/dev/null; do
    i=$((i + 1))
    if ! kill -0 "$(cat "$PID")" 2>/dev/null || [ $i -gt 30 ]; then
        echo "cs-start: the stand-in did not start; see $LOG" >&2
        tail -n 20 "$LOG" >&2 || true
        exit 1
    fi
    sleep 1
done
echo "cs-start: ready: $(grep "listening on" "$LOG")"
