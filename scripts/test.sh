#!/usr/bin/env bash
# Builds src/ and the tests, then runs every test under Mono. Fails when the build or a test fails.
set -euo pipefail
cd "$(dirname "$0")/.."
export DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1

dotnet build tests/SSPR.Tests.vbproj -nologo -v quiet -clp:ErrorsOnly

packages="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')"
mono "${packages%/}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/SSPR.Tests.dll
