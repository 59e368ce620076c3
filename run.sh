#!/usr/bin/env bash
# bash run.sh test                       builds, then runs every test
# bash run.sh start STEP_FOLDER [ARG...]  builds, then starts the host stand-in on a step folder
# Meanwhile a throwaway PostgreSQL cluster serves the DSN of db/odbc.ini on localhost, the SQLite
# file that stands in for the Access database is made anew, and Xvfb runs where no DISPLAY is set;
# all are stopped afterwards.
set -euo pipefail
cd "$(dirname "$0")"
mode=$1
shift
export ODBCINI=$PWD/db/odbc.ini MONO_IOMAP=all
dotnet build -nologo -v q tests/Tests.vbproj >&2
tmp=$(mktemp -d)
chmod 755 "$tmp"
chown postgres "$tmp"
pgbin=$(ls -d /usr/lib/postgresql/*/bin | tail -n 1)
pg() { runuser -u postgres -- "$pgbin/$@"; }
stop() {
  pg pg_ctl -D "$tmp/data" -m fast stop >/dev/null 2>&1 || true
  [ -z "${xvfb:-}" ] || kill "$xvfb"
  rm -rf "$tmp"
}
trap stop EXIT
pg initdb -D "$tmp/data" -U postgres -E UTF8 --locale=C --auth-local=trust --auth-host=scram-sha-256 >/dev/null
pg pg_ctl -D "$tmp/data" -w -l "$tmp/log" -o "-p 55432 -k $tmp -c listen_addresses=localhost" start >/dev/null
pg psql -h "$tmp" -p 55432 -q -v ON_ERROR_STOP=1 < db/postgres.sql
rm -f tests/steps/access/sales.sqlite
isql -k "Driver=SQLite3;Database=tests/steps/access/sales.sqlite" -b < db/access.sql >/dev/null
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :93 -nolisten tcp >/dev/null 2>&1 &
  xvfb=$!
  export DISPLAY=:93
  sleep 1
fi
case $mode in
  test)
    runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
    status=0
    mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow | tee "$tmp/out" || status=$?
    sed -n 's/.*Total: \([0-9]*\), Errors: [0-9]*, Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3/p' "$tmp/out" |
      { read -r total failed skipped; echo "xunit: $((total - failed - skipped)) passed, $failed failed, $skipped skipped"; }
    exit "$status" ;;
  start) mono stubs/Host/bin/Debug/net48/Host.exe "$@" ;;
esac
