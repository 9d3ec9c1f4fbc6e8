#!/usr/bin/env bash
# Runs the example against the SQL Server stand-in: builds the example (and the library), starts the
# stand-in on a fresh data folder, runs the example under Mono, stops the stand-in.
# Usage: bash example/run.sh <server> <company database>    e.g. bash example/run.sh localhost MacExample
# The stand-in listens on 127.0.0.1:1433, or on $SQLSTANDIN_PORT (then name the server "localhost,<port>").
set -eu
export MONO_IOMAP=all  # the library builds paths with backslashes
cd "$(dirname "$0")/.."
port=${SQLSTANDIN_PORT:-1433}
if (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; then
  echo "port $port is in use; stop that server or set SQLSTANDIN_PORT" >&2
  exit 1
fi
dotnet build example/Example.vbproj -c Release -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -c Release -nologo -v q
data=$(mktemp -d)
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll --data "$data" --port "$port" --sa-password YOUR_SQL_PASSWORD > "$data.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$data" "$data.log"' EXIT
for i in $(seq 1 60); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.5; done
mono example/bin/Release/net48/Example.exe "$@"
