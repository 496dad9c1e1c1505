#!/usr/bin/env bash
# Builds every part and runs the tests: starts a throwaway PostgreSQL and the SQL Server
# stand-in (stubs/SqlServer) with database/schema.sql, runs the tests under Xvfb with Mono, and
# stops what it started. Ports: PGPORT (55432) and STANDIN_PORT (14330), both on 127.0.0.1; the
# tests' App.config points BD at the stand-in's port. With arguments, it runs that command
# instead of the tests (e.g. an example) while the services are up.
set -euo pipefail
cd "$(dirname "$0")"
PGPORT=${PGPORT:-55432}
STANDIN_PORT=${STANDIN_PORT:-14330}
export MONO_IOMAP=all

dotnet build Enterprise.slnx -v q -nologo
dotnet build stubs/SqlServer -v q -nologo

work=$(mktemp -d)
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
[ "$(id -u)" = 0 ] && chown postgres "$work"
stop() {
    [ -n "${standin:-}" ] && kill "$standin" 2>/dev/null || true
    [ -n "${xvfb:-}" ] && kill "$xvfb" 2>/dev/null || true
    as_pg "$pgbin/pg_ctl" -D "$work/db" -m fast stop >/dev/null 2>&1 || true
    rm -rf "$work"
}
trap stop EXIT
as_pg "$pgbin/initdb" -D "$work/db" -A trust -U postgres >/dev/null
as_pg "$pgbin/pg_ctl" -D "$work/db" -l "$work/pg.log" -w \
    -o "-p $PGPORT -k $work -c listen_addresses=127.0.0.1" start >/dev/null

dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port="$STANDIN_PORT" \
    --postgres="Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=postgres;Pooling=false" \
    --schema=database/schema.sql > "$work/standin.log" 2>&1 &
standin=$!
for _ in $(seq 100); do
    grep -q listening "$work/standin.log" && break
    kill -0 "$standin" 2>/dev/null || { cat "$work/standin.log"; exit 1; }
    sleep 0.2
done

status=0
if [ $# -gt 0 ]; then
    "$@" || status=1
else
# One Xvfb serves both projects: it picks a free display itself and writes its number once it
# takes connections (-displayfd), and it stays up between the projects (-noreset).
Xvfb -displayfd 3 -nolisten tcp -noreset -ac -screen 0 1024x768x24 3>"$work/display" 2>"$work/xvfb.log" &
xvfb=$!
for _ in $(seq 100); do
    [ -s "$work/display" ] && break
    kill -0 "$xvfb" 2>/dev/null || { cat "$work/xvfb.log"; exit 1; }
    sleep 0.1
done
export DISPLAY=:$(cat "$work/display")
for project in tests/*/*.??proj; do
    [ -e "$project" ] || continue
    timeout 900 dotnet test "$project" --nologo 2>&1 | tee -a "$work/tests.log" || status=1
    [ "${PIPESTATUS[0]}" = 0 ] || status=1
done
passed=$(grep -o 'Passed: *[0-9]*' "$work/tests.log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -o 'Failed: *[0-9]*' "$work/tests.log" | awk '{s+=$2} END {print s+0}')
echo "tests: $passed passed, $failed failed"
fi
[ $status = 0 ] || { echo "--- stand-in log (last lines)"; tail -40 "$work/standin.log"; cat "$work/xvfb.log" 2>/dev/null; }
exit $status
