#!/usr/bin/env bash
# Builds src/ and the tests, starts the database, then runs every test under Mono. Fails when the build or a test fails.
set -euo pipefail
cd "$(dirname "$0")/.."
export DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1

dotnet build tests/SSPR.Tests.vbproj -nologo -v quiet -clp:ErrorsOnly

# The database, central-service and page tests need the running site of scripts/start.sh (MariaDB loaded anew, the SMTP
# server writing <run dir>/smtp.log, the central-service stand-in and the directory accounts in <run dir>/directory.txt).
mkdir -p "${SSPR_RUN_DIR:-.run}"
export SSPR_RUN_DIR="$(cd "${SSPR_RUN_DIR:-.run}" && pwd)"
export SSPR_DIRECTORY_FILE="$SSPR_RUN_DIR/directory.txt"
sh scripts/start.sh

packages="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')"
mono "${packages%/}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/SSPR.Tests.dll | tee "$SSPR_RUN_DIR/xunit.log"
# The runner's totals as one plain closing line.
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$SSPR_RUN_DIR/xunit.log" |
    awk -F'[^0-9]+' '{ print $2 - $3 - $4 - $5 " passed, " $3 + $4 " failed, " $5 " skipped" }'
