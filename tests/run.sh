#!/bin/bash
# The test command: builds the solution, starts a private MariaDB on 127.0.0.1:${TEST_DB_PORT:-3307}
# (own data folder and socket under /tmp), loads stubs/vvserver.sql into database vvserver,
# makes the host names the code names resolve, runs the xunit tests under Mono and Xvfb from a
# lower-case copy of the test output, prints "N passed, N failed, N skipped" and stops MariaDB.
# Extra arguments go to the xunit console runner (e.g. -class LauncherTests). To run beside
# another run, set TEST_DB_PORT to a free port and TEST_ARTIFACTS to a build folder of your own.
set -u
cd "$(dirname "$0")/.."
export TEST_DB_PORT=${TEST_DB_PORT:-3307}
export MONO_IOMAP=all
export LANG=C.UTF-8 LC_ALL=C.UTF-8
work=/tmp/sssm-test-$$
dbdir=$work/db
out=$work/bin
mkdir -p "$work/tmp"
export TMPDIR=$work/tmp

cleanup() {
  if [ -f "$dbdir/mysqld.pid" ]; then
    pid=$(cat "$dbdir/mysqld.pid"); kill "$pid" 2>/dev/null
    for i in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
  fi
  rm -rf "$work"
}
trap cleanup EXIT

if [ -n "${TEST_ARTIFACTS:-}" ]; then
  dotnet build SSSM.sln -nologo -v q -clp:ErrorsOnly --artifacts-path "$TEST_ARTIFACTS" || exit 1
  built=$TEST_ARTIFACTS/bin/Tests/debug
else
  dotnet build SSSM.sln -nologo -v q -clp:ErrorsOnly || exit 1
  built=tests/bin/Debug/net48
fi

# the host names the code names resolve through /etc/hosts
for h in shopnet.example www.vendor.example; do
  getent hosts "$h" >/dev/null || echo "127.0.0.1 $h" >> /etc/hosts
done

# private MariaDB
sql() { mariadb --no-defaults -h127.0.0.1 -P"$TEST_DB_PORT" -uroot "$@"; }
if sql -e "select 1" >/dev/null 2>&1; then echo "port $TEST_DB_PORT is in use: set TEST_DB_PORT"; exit 1; fi
mkdir -p "$dbdir"
dbopts=(--no-defaults --datadir="$dbdir/data" --lower-case-table-names=1
        --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci)
mariadb-install-db "${dbopts[@]}" --user=root --auth-root-authentication-method=normal >"$work/install.log" 2>&1 \
  || { cat "$work/install.log"; exit 1; }
mysqld "${dbopts[@]}" --user=root --bind-address=127.0.0.1 --port="$TEST_DB_PORT" \
  --socket="$dbdir/mysqld.sock" --pid-file="$dbdir/mysqld.pid" --log-error="$dbdir/error.log" &
for i in $(seq 60); do sql -e "select 1" >/dev/null 2>&1 && break; sleep 1; done
sql -e "select 1" >/dev/null || { cat "$dbdir/error.log"; exit 1; }
if [ -f stubs/vvserver.sql ]; then
  sql -e "create database vvserver character set utf8mb4 collate utf8mb4_general_ci" &&
  sql vvserver < stubs/vvserver.sql || exit 1
fi

# run from a lower-case path: clsTConfig and the launcher lower-case the folder they read
cp -r "$built" "$out"
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
cd "$out"
xvfb-run -a mono "$runner" "$out/Tests.dll" -noshadow "$@" 2>&1 | tee "$work/xunit.log"
rc=${PIPESTATUS[0]}
summary=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" "$work/xunit.log" | tail -1)
if [ -z "$summary" ]; then echo "0 passed, 1 failed"; exit 1; fi
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
exit $rc
