#!/usr/bin/env bash
# Builds src/ and the tests, starts the database, then runs every test under Mono. Fails when the build or a test fails.
set -euo pipefail
cd "$(dirname "$0")/.."
export DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1

dotnet build tests/SSPR.Tests.vbproj -nologo -v quiet -clp:ErrorsOnly

# The database tests need the MariaDB of scripts/db-start.sh, loaded anew from src/App_Data/SSPR.sql.
sh scripts/db-start.sh

# The central-service tests need the SMTP server (messages in <run dir>/smtp.log) and the central-service stand-in
# (scripts/cs-start.sh), which changes accounts in its accounts file: the run gives it a copy of src/App_Data/directory.txt.
mkdir -p "${SSPR_RUN_DIR:-.run}"
export SSPR_RUN_DIR="$(cd "${SSPR_RUN_DIR:-.run}" && pwd)"
RUN=$SSPR_RUN_DIR
if ! { [ -f "$RUN/smtp.pid" ] && kill -0 "$(cat "$RUN/smtp.pid")" 2>/dev/null; }; then
    setsid /usr/bin/python3 -u -m aiosmtpd -n -l "127.0.0.1:${SSPR_SMTP_PORT:-2525}" </dev/null >>"$RUN/smtp.log" 2>&1 &
    echo $! >"$RUN/smtp.pid"
fi
cp src/App_Data/directory.txt "$RUN/directory.txt"
export SSPR_DIRECTORY_FILE="$RUN/directory.txt"
sh scripts/cs-start.sh

packages="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')"
mono "${packages%/}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/SSPR.Tests.dll
