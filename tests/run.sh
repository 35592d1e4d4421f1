#!/usr/bin/env bash
# Builds tests/ (and with it src/ and stubs/), starts the stand-ins on a fresh data file, runs the tests with xunit's
# console runner under mono and Xvfb, stops the stand-ins and exits with the tests' status.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/TORLATOR.Tests.vbproj -nologo -v q
TORLATOR_DB="$(mktemp -d)/torlator.db"
. stubs/inicia.sh
RUNNER="$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$RUNNER" tests/bin/Debug/net48/TORLATOR.Tests.dll
