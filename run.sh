#!/usr/bin/env bash
# Builds and runs StudentsAssessment on this machine:
#   ./run.sh start   build, then start the SQL Server stand-in, the Mono FastCGI server and nginx;
#                    the site answers at http://127.0.0.1:8080/
#   ./run.sh stop    stop what start started (by the pids it wrote)
#   ./run.sh test    start, run the tests in tests/, stop
set -euo pipefail
top=$(cd "$(dirname "$0")" && pwd)
run="$top/.run"
export MONO_IOMAP=all

build() {
    (cd "$top/src" && npm install --no-audit --no-fund --silent && dotnet build -nologo -v q)
    dotnet build -nologo -v q "$top/stubs/SqlServer/SqlServer.vbproj" -o "$run/sqlserver"
}

wait_for() { # $1 = what, $2 = seconds, rest = command that succeeds when ready
    local what=$1 secs=$2; shift 2
    for _ in $(seq "$secs"); do "$@" >/dev/null 2>&1 && return 0; sleep 1; done
    echo "$what did not start; see $run" >&2; return 1
}

start() {
    stop quiet
    mkdir -p "$run"
    build
    dotnet "$run/sqlserver/SqlServer.dll" 1433 "$top/src/App_Data/AssessmentDB.sql" >"$run/sqlserver.log" 2>&1 &
    echo $! >"$run/sqlserver.pid"
    wait_for "SQL Server stand-in" 60 grep -q listening "$run/sqlserver.log"
    fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 >"$run/fastcgi.log" 2>&1 &
    echo $! >"$run/fastcgi.pid"
    sed -e "s|@RUN@|$run|g" -e "s|@SRC@|$top/src|g" "$top/host/nginx.conf" >"$run/nginx.conf"
    nginx -e "$run/nginx-error.log" -c "$run/nginx.conf" -p "$run" >"$run/nginx.log" 2>&1 &
    echo $! >"$run/nginx.pid.started"
    # The first request compiles the views, which can take a minute.
    wait_for "The site" 300 curl -sf -o /dev/null http://127.0.0.1:8080/
    echo "StudentsAssessment is running: browse http://127.0.0.1:8080/ (stop with ./run.sh stop)"
}

stop() {
    for f in nginx.pid.started fastcgi.pid sqlserver.pid; do
        if [ -f "$run/$f" ]; then
            kill "$(cat "$run/$f")" 2>/dev/null || true
            rm -f "$run/$f"
        fi
    done
    [ "${1:-}" = quiet ] || echo "stopped"
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    test)
        start
        trap 'stop' EXIT
        dotnet test "$top/tests/StudentsAssessment.Tests/StudentsAssessment.Tests.vbproj" -nologo
        ;;
    *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
