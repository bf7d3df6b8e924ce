#!/usr/bin/env bash
# Builds every part and runs every test: the SQL Server stand-in is started on 127.0.0.1 for the tests
# that need a database, and the schema is loaded into it through SqlClient first.
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
SQLSERVER_PORT="${SQLSERVER_PORT:-14330}"; export SQLSERVER_PORT
make -s -C stubs/cbx_enc || exit 1
dotnet build AccessControl.sln -nologo -v:q || exit 1
LOG=$(mktemp); STANDIN_PID=""
if [ -d stubs/sqlserver ]; then
  bash scripts/start-sqlserver.sh "$SQLSERVER_PORT" || exit 1
  STANDIN_PID=$(cat /tmp/accesscontrol-sqlserver.pid)
fi
dotnet test AccessControl.sln --no-build -nologo -m:1 2>&1 | tee "$LOG"; RC=${PIPESTATUS[0]}
[ -n "$STANDIN_PID" ] && kill "$STANDIN_PID" 2>/dev/null
passed=$(grep -oE 'Passed: +[0-9]+' "$LOG" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$LOG" | awk '{s+=$2} END {print s+0}')
echo "tests: $passed passed, $failed failed"
exit $RC
