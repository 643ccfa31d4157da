#!/usr/bin/env bash
# Builds everything, starts the example site and the services it needs (example-start.sh), runs the
# tests against it, stops what it started and prints "N passed, N failed".
set -uo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
export RUN_DIR=${RUN_DIR:-/tmp/appctrloffset}
trap '"$ROOT/scripts/stop.sh"' EXIT
"$ROOT/scripts/example-start.sh" || exit 1
export SITE_DIR=$RUN_DIR/site APP_URL=http://127.0.0.1:${WEB_PORT:-8080}/Default.aspx
dotnet test "$ROOT/tests/AppCtrlOffSet.Tests.vbproj" -nologo 2>&1 | tee "$RUN_DIR/test.log"
rc=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$RUN_DIR/test.log" | grep -oE '[0-9]+' | tail -n 1)
failed=$(grep -oE 'Failed: +[0-9]+' "$RUN_DIR/test.log" | grep -oE '[0-9]+' | tail -n 1)
echo "${passed:-0} passed, ${failed:-0} failed"
[ "${passed:-0}" -gt 0 ] || rc=1
exit "$rc"
