#!/usr/bin/env bash
# Installs what is missing, builds, starts a throwaway PostgreSQL (run/testdb) and the host, runs
# the tests over HTTP, stops what it started, and exits with the tests' status.
set -euo pipefail
cd "$(dirname "$0")"
rm -rf run/testdb
export PGDATA=$PWD/run/testdb
source ./start.sh
status=0
dotnet test tests -nologo 2>&1 | tee run/test.log || status=$?
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\),.*/\2 passed, \1 failed/p' run/test.log
exit $status
