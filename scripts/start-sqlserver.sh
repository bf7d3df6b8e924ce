#!/usr/bin/env bash
# Starts the SQL Server stand-in (stubs/sqlserver) on 127.0.0.1:PORT with a fresh data folder and loads the schema
# into it through SqlClient (database/SchemaLoader): the Aurora database (002 and the web) and ServerTools (007).
# Usage: scripts/start-sqlserver.sh [PORT]   (the stand-in's pid is written to /tmp/accesscontrol-sqlserver.pid)
set -euo pipefail
cd "$(dirname "$0")/.."
PORT="${1:-14330}"; DATA="${SQLSERVER_DATA:-/tmp/accesscontrol-sqldata-$PORT}"
if (echo > "/dev/tcp/127.0.0.1/$PORT") 2>/dev/null; then echo "port $PORT is already in use" >&2; exit 1; fi
rm -rf "$DATA"; mkdir -p "$DATA"
dotnet stubs/sqlserver/bin/Debug/net10.0/SqlServerStandIn.dll --port "$PORT" --data "$DATA" > "$DATA/standin.log" 2>&1 &
echo $! > /tmp/accesscontrol-sqlserver.pid
for i in $(seq 1 100); do (echo > "/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && break; sleep 0.2; done
kill -0 "$(cat /tmp/accesscontrol-sqlserver.pid)" || { cat "$DATA/standin.log" >&2; exit 1; }
LOADER="mono database/SchemaLoader/bin/Debug/net48/SchemaLoader.exe"
FILES=(database/schema.sql); [ -f database/valvivio.sql ] && FILES+=(database/valvivio.sql)
$LOADER --replace "127.0.0.1,$PORT" Aurora "${FILES[@]}"
$LOADER --replace "127.0.0.1,$PORT" ServerTools database/servertools.sql
echo "SQL Server stand-in on 127.0.0.1:$PORT (pid $(cat /tmp/accesscontrol-sqlserver.pid)), schema loaded"
