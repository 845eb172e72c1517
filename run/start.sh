#!/bin/bash
# The start command: builds the program, starts the SQL Server stand-in (data in run/data), and
# runs Form1 under Mono from run/autosendtoserver, in a real window on $DISPLAY (an Xvfb display
# :99 is started when none is set). Closing the window stops what this started.
set -e
cd "$(dirname "$0")"
dotnet build ../src/autosendtoserver.vbproj -v q -nologo
bash ../stubs/sqlserver/serve.sh "$PWD/data"
trap 'kill $(cat ../data/server.pid) $xvfb 2>/dev/null' EXIT
if [ -z "$DISPLAY" ]; then Xvfb :99 -screen 0 1280x800x24 & xvfb=$!; export DISPLAY=:99; sleep 1; fi
cd autosendtoserver
mkdir -p c:/logs
MONO_IOMAP=all mono ../../src/bin/Debug/net48/autosendtoserver.exe
