#!/usr/bin/env bash
# Builds the library, its stand-ins, the example and the tests, starts the SQL Server stand-in on a fresh data
# folder, runs the tests under Xvfb (forms need a display), then stops the stand-in.
set -eu
export MONO_IOMAP=all  # the library builds paths with backslashes
cd "$(dirname "$0")"
if (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  echo "port 1433 is in use: stop that server first (the tests talk to localhost:1433)" >&2
  exit 1
fi
dotnet build tests/Tests.vbproj -c Release -nologo -v q
dotnet build example/Example.vbproj -c Release -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
dotnet build stubs/SqlServer/SqlServer.vbproj -c Release -nologo -v q
# The library shows its busy window from a worker thread that pumps messages while the main thread draws; under
# Mono that now and then crashes in libgdiplus or Xlib (after which Mono's crash reporter hangs) or leaves Mono's windowing
# stuck, so that busy windows stay open. Such a run is cut off after 10 minutes, and a run that did not pass runs
# again (up to three runs in all) on a fresh stand-in and display: a fault in the code fails every run.
data=""; server=""
stop() { [ -z "$server" ] || { kill $server 2>/dev/null; wait $server || true; rm -rf "$data" "$data.log"; }; }
trap stop EXIT
for try in 1 2 3; do
  stop
  data=$(mktemp -d)
  dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll --data "$data" --sa-password x --password-alias '<password>=YOUR_SQL_PASSWORD' > "$data.log" 2>&1 &
  server=$!
  for i in $(seq 1 60); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.5; done
  rc=0
  timeout -k 10 600 xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Release/net48/Tests.dll -parallel none -noappdomain || rc=$?
  [ $rc = 0 ] && exit 0
  echo "the test run did not pass (exit code $rc)" >&2
done
exit $rc
