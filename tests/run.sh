#!/usr/bin/env bash
# Builds src/ and tests/, runs the tests with xunit's console runner under mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/TORLATOR.Tests.vbproj -nologo -v q
RUNNER="$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$RUNNER" tests/bin/Debug/net48/TORLATOR.Tests.dll
