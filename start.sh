#!/usr/bin/env bash
# Builds DravaDor and the SQL Server stand-in, then starts both in the background: the stand-in on
# 127.0.0.1,14330 (as Util/Config.ini names it) serving the .mdf files of /tmp/DravaDor/Dados, and
# the service under mono-service, its event log written to /tmp/DravaDor/EventLog.
set -e
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -nologo -v q
dotnet build src -nologo -v q
out=$PWD/src/bin/Debug/net48
mkdir -p /tmp/DravaDor/Dados /tmp/DravaDor/Copias
nohup mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 /tmp/DravaDor/Dados sa backup > /tmp/DravaDor/SqlServer.log 2>&1 &
echo $! > /tmp/DravaDor/SqlServer.pid
ln -sf /usr/lib/mono/4.5/mono-service.exe "$out/"
MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:/tmp/DravaDor/EventLog nohup mono "$out/mono-service.exe" -d:"$out" -l:/tmp/DravaDor/DravaDor.lock DravaDor.exe > /dev/null 2>&1 &
echo "Started: event log in /tmp/DravaDor/EventLog/Application, backups in /tmp/DravaDor/Copias"
