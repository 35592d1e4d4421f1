#!/usr/bin/env bash
# Builds TORLATOR and the stand-ins, starts the stand-ins on a fresh data file, then opens the window
# (under Xvfb where there is no display). Closing the window stops the stand-ins.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build stubs/TORLATOR.Stubs.vbproj -nologo -v q
. stubs/inicia.sh
if [ -n "${DISPLAY:-}" ]; then mono src/bin/Debug/net48/TORLATOR.exe
else xvfb-run -a mono src/bin/Debug/net48/TORLATOR.exe; fi
