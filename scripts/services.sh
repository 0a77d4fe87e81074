#!/usr/bin/env bash
# Starts PostgreSQL and the SQL Server stand-in (stubs/SqlServer, port 1433) where they are not
# running, and creates the databases edoka, journale and bms from their schema files where they do
# not exist. With --fresh the databases are made anew. The id of a stand-in that it starts goes to
# /tmp/sqlserver-standin.pid.
set -eu
top=$(cd "$(dirname "$0")/.." && pwd)
if ! pg_lsclusters -h | grep -q online; then
    pg_lsclusters -h | while read -r version cluster _; do pg_ctlcluster "$version" "$cluster" start; done
fi
user=$(whoami)
if ! runuser -u postgres -- psql -tAc "select 1 from pg_roles where rolname = '$user'" | grep -q 1; then
    runuser -u postgres -- createuser -s "$user"
fi
for db in edoka:002_EDKB07WS/sql/edoka.sql journale:002_EDKB07WS/sql/journale.sql bms:001_DataAccess/sql/bms.sql; do
    name=${db%%:*}; file=$top/${db#*:}
    if [ "${1:-}" = --fresh ]; then psql -q -d postgres -c "drop database if exists $name with (force)" 2>/dev/null; fi
    if ! psql -tAd postgres -c "select 1 from pg_database where datname = '$name'" | grep -q 1; then
        psql -q -d postgres -c "create database $name"
        psql -q -v ON_ERROR_STOP=1 -d "$name" -f "$file"
    fi
done
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
    stub=$top/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll
    [ -f "$stub" ] || dotnet build "$top/stubs/SqlServer" -nologo -v q
    nohup dotnet "$stub" 1433 > /tmp/sqlserver-standin.log 2>&1 &
    echo $! > /tmp/sqlserver-standin.pid
    for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
