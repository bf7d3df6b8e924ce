#!/usr/bin/env bash
# Builds the Aurora web site (001_AuroraWeb/src) and serves it on http://127.0.0.1:8080 with nginx and
# fastcgi-mono-server4 (Debian packages nginx, mono-fastcgi-server4; xsp4 fails at start on this Mono).
#   bash 001_AuroraWeb/start-web.sh        build, start the database, then the site (a running copy is stopped first)
#   bash 001_AuroraWeb/start-web.sh stop   stop the site started here
# Settings: WEB_PORT (8080), WEB_FASTCGI_PORT (9000), WEB_RUN_DIR (/tmp/aurora-web: pids, logs, nginx.conf).
set -euo pipefail

HERE="$(cd "$(dirname "$0")" && pwd)"
ROOT="$(dirname "$HERE")"
SITE="$HERE/src"
RUN="${WEB_RUN_DIR:-/tmp/aurora-web}"
PORT="${WEB_PORT:-8080}"
FASTCGI_PORT="${WEB_FASTCGI_PORT:-9000}"

stop_pid_file() {
    local pid_file="$1"
    if [ -f "$pid_file" ]; then
        local pid
        pid="$(cat "$pid_file")"
        if kill "$pid" 2>/dev/null; then
            for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
        fi
        rm -f "$pid_file"
    fi
}

stop_web() {
    stop_pid_file "$RUN/nginx.pid"
    stop_pid_file "$RUN/fastcgi.pid"
}

start_database() {
    # ---- DATABASE: the SQL Server stand-in (stubs/sqlserver) with the schema (database/) ----
    # The site reads database Aurora on 127.0.0.1,14330 as sa (Web.config, connectionStrings "Valvivio").
    # Nothing is started when a server already answers there. Without a database the site shows its
    # error page (Home/ErrorOccurred).
    if (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
        return 0
    fi
    if [ -f "$ROOT/scripts/start-sqlserver.sh" ]; then
        bash "$ROOT/scripts/start-sqlserver.sh" 14330
    else
        echo "start-web.sh: no database on 127.0.0.1,14330 and no scripts/start-sqlserver.sh to start one" >&2
    fi
}

if [ "${1:-}" = "stop" ]; then
    stop_web
    exit 0
fi

for tool in dotnet mono nginx fastcgi-mono-server4 curl; do
    command -v "$tool" >/dev/null || { echo "start-web.sh: $tool is missing (apt-get install -y nginx mono-fastcgi-server4 curl)" >&2; exit 1; }
done

# Build: the project puts AuroraWeb.dll and the Valvivio library into src/bin/, where ASP.NET loads them.
dotnet build "$SITE/AuroraWeb.vbproj" -nologo -v q
test -f "$SITE/bin/AuroraWeb.dll" || { echo "start-web.sh: $SITE/bin/AuroraWeb.dll was not built" >&2; exit 1; }
# Roslyn's vbc.exe, run by host/vbnc when Mono's ASP.NET compiles the .vbhtml views.
dotnet restore "$HERE/host/RoslynVbnc.proj" -nologo -v q

start_database

stop_web
mkdir -p "$RUN" "$SITE/TempImages"

# Mono's ASP.NET runs "vbnc" from PATH to compile VB views: host/ holds that script.
PATH="$HERE/host:$PATH" MONO_IOMAP=all setsid fastcgi-mono-server4 \
    "/applications=/:$SITE" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" /loglevels=Standard \
    >"$RUN/fastcgi.log" 2>&1 </dev/null &
echo $! >"$RUN/fastcgi.pid"

sed -e "s|@RUN@|$RUN|g" -e "s|@SITE@|$SITE|g" -e "s|@PORT@|$PORT|g" -e "s|@FASTCGI_PORT@|$FASTCGI_PORT|g" \
    "$HERE/host/nginx.conf.in" >"$RUN/nginx.conf"
nginx -e "$RUN/nginx-error.log" -c "$RUN/nginx.conf"

# The first request compiles the views, which takes a while.
for _ in $(seq 120); do
    status="$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/Account/LogOn" || true)"
    if [ "$status" = "200" ]; then
        echo "Aurora web: http://127.0.0.1:$PORT/ (logs in $RUN; stop: bash $HERE/start-web.sh stop)"
        exit 0
    fi
    sleep 1
done
echo "start-web.sh: the site did not answer on port $PORT; see $RUN/fastcgi.log and $RUN/nginx-error.log" >&2
exit 1
