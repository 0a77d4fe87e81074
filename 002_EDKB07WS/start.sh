#!/usr/bin/env bash
# Starts the service EDKB07WS as mono-service runs it (the Windows service manager's stand-in):
# PostgreSQL and the SQL Server stand-in first, where they are not running, and the folders that
# EDKB07.XML names. SIGTERM stops it. Optional argument: the folder that holds EDKB07WS.exe.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
bin=$(cd "${1:-$here/src/bin/Debug/net48}" && pwd)
bash "$here/../scripts/services.sh"
mkdir -p /tmp/EDKB07/{ColdOutput,Temp,Output,TestParam,Param,Cmd,Work,PS,PDF,MD,EventLog}
cd "$bin"
export MONO_IOMAP=all MONO_EVENTLOG_TYPE=${MONO_EVENTLOG_TYPE:-local:/tmp/EDKB07/EventLog}
exec mono-service --no-daemon -l:/tmp/EDKB07/EDKB07WS.lock -d:"$bin" EDKB07WS.exe
