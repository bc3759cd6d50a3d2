#!/usr/bin/env bash
# Builds Cube Credit Service and its stand-ins, starts the SQL Server stand-in on 127.0.0.1:1433 with
# the Cube and RightFax databases built anew in run/data (their schemas, then any row scripts given
# as Cube=file.sql or RightFax=file.sql), then runs the service with mono-service until Ctrl+C or
# SIGTERM, which stop the service (OnStop) and then the stand-in. Event log entries: run/eventlog.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -nologo -v q
dotnet build src -nologo -v q
run="$PWD/run"
mkdir -p "$run"
rm -f "$run/ccs.lock"
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$run/data" 1433 Cube=src/Database/Cube.sql RightFax=stubs/SqlServer/RightFax.sql "$@" &
standin=$!
trap 'kill $standin 2>/dev/null' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do
  kill -0 $standin
  sleep 0.5
done
MONO_EVENTLOG_TYPE="local:$run/eventlog" mono-service --no-daemon -l:"$run/ccs.lock" src/bin/Debug/net48/CubeCreditService.exe &
service=$!
trap 'kill -TERM $service 2>/dev/null' INT TERM
wait $service || wait $service
