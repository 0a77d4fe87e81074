#!/usr/bin/env bash
# Builds both parts, the stand-ins and the tests, makes the databases anew, starts PostgreSQL and
# the SQL Server stand-in where they are not running, and runs all tests under Mono.
set -u
cd "$(dirname "$0")"
for project in stubs/SqlServer 002_EDKB07WS/tests 001_DataAccess/tests 001_DataAccess/example; do
    dotnet build "$project" -nologo -v q -clp:ErrorsOnly || exit 1
done
standin=started; (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && standin=running
bash scripts/services.sh --fresh || exit 1
mkdir -p /tmp/EDKB07/EventLog
export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:/tmp/EDKB07/EventLog
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
status=0; passed=0; failed=0
for tests in 002_EDKB07WS/tests/bin/Debug/net48/EDKB07WS.Tests.dll 001_DataAccess/tests/bin/Debug/net48/DataAccess.Tests.dll; do
    mono "$runner" "$tests" -noshadow -xml "$tests.xml" || status=1
    passed=$((passed + $(grep -o ' passed="[0-9]*"' "$tests.xml" | grep -o '[0-9]*' | head -1)))
    failed=$((failed + $(grep -o ' failed="[0-9]*"' "$tests.xml" | grep -o '[0-9]*' | head -1)))
done
[ "$standin" = started ] && kill "$(cat /tmp/sqlserver-standin.pid)"
echo "$passed passed, $failed failed"
exit $status
