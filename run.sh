#!/usr/bin/env bash
# Builds the application and serves it on http://localhost:8080/ until stopped: the SQL Server
# stand-in on a fresh WGRData database, fastcgi-mono-server4 and nginx.
# `bash run.sh test` runs the tests against it instead, then stops it.
set -eu
cd "$(dirname "$0")"
dotnet build src/App.vbproj
dotnet build stubs/SqlServer
mkdir -p .run
trap 'kill $(jobs -p) 2>/dev/null' EXIT
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll src/App_Data/WGRData.sql &
MONO_EVENTLOG_TYPE=local:$PWD/.run/eventlog fastcgi-mono-server4 --applications=/:$PWD/src --socket=tcp:127.0.0.1:9000 &
nginx -p "$PWD" -c nginx.conf &
timeout 120 bash -c "until curl -sf -o /dev/null http://localhost:8080/Readings.aspx; do sleep 1; done"
echo "Serving http://localhost:8080/"
if [ "${1:-}" = test ]; then dotnet test tests; else wait; fi
