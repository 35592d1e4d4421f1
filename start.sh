#!/usr/bin/env bash
# Builds TORLATOR and opens its window (under Xvfb where there is no display).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/TORLATOR.vbproj -nologo -v q
if [ -n "${DISPLAY:-}" ]; then mono src/bin/Debug/net48/TORLATOR.exe
else xvfb-run -a mono src/bin/Debug/net48/TORLATOR.exe; fi
