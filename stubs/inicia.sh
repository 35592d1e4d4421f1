# Sourced by start.sh and tests/run.sh from the project's root, after the build: starts the stand-ins of
# stubs/ in the background on a fresh SQLite file ($TORLATOR_DB) with the token of src/App.config, and
# stops them by their process id when the calling script exits.
TORLATOR_DB="${TORLATOR_DB:-${TMPDIR:-/tmp}/torlator.db}"
export TORLATOR_DB
TOKEN=$(sed -n '/name="tokenAPI"/{n;s/.*<value>\(.*\)<\/value>.*/\1/p}' src/App.config)
STUBS_LOG=$(mktemp)
mono stubs/bin/Debug/net48/TORLATOR.Stubs.exe "$TORLATOR_DB" "$TOKEN" >"$STUBS_LOG" 2>&1 &
STUBS_PID=$!
trap 'kill $STUBS_PID 2>/dev/null' EXIT
for _ in $(seq 150); do
  grep -q listos "$STUBS_LOG" && break
  kill -0 $STUBS_PID 2>/dev/null || { cat "$STUBS_LOG"; exit 1; }
  sleep 0.1
done
cat "$STUBS_LOG"
