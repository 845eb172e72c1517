#!/bin/bash
# Builds the SQL Server stand-in and starts it in the background on the data folder $1 (made if
# missing), with src/schema.sql; returns once it listens. Its process id is in $1/server.pid.
set -e
top="$(cd "$(dirname "$0")/../.." && pwd)"
mkdir -p "$1"
dotnet build "$top/stubs/sqlserver/sqlserver.vbproj" -v q -nologo > "$1/build.log" || { cat "$1/build.log"; exit 1; }
dotnet "$top/stubs/sqlserver/bin/Debug/net10.0/sqlserver.dll" "$1" "$top/src/schema.sql" > "$1/server.log" 2>&1 &
echo $! > "$1/server.pid"
for i in $(seq 100); do grep -q ready "$1/server.log" && exit 0; sleep 0.2; done
cat "$1/server.log"; exit 1
