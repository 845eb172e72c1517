#!/bin/bash
# The test command: builds the program and its tests, starts the SQL Server stand-in on a new
# data folder, runs the tests under Mono in Xvfb, stops the stand-in.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/autosendtoserver.Tests.vbproj -v q -nologo
data="$(mktemp -d)"
bash stubs/sqlserver/serve.sh "$data"
trap 'kill $(cat "$data/server.pid")' EXIT
runner="$(dotnet nuget locals global-packages --list | sed 's/^[^:]*: *//')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/net48/autosendtoserver.Tests.dll -noshadow "$@" | tee "$data/tests.log"
status=${PIPESTATUS[0]}
awk '/Total:/ { gsub(",", ""); print "tests: " $3 - $5 - $7 - $9 " passed, " $5 + $7 " failed" }' "$data/tests.log"
exit $status
