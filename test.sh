#!/usr/bin/env bash
# Builds everything, starts the service as start.sh does, runs the tests against it over HTTP and
# stops what it started. Exits non-zero when a test fails.
set -u
cd "$(dirname "$0")"
export PORT=${PORT:-8080} DALSANIX_ROOT=$PWD
dotnet build stubs/SqlServer/SqlServer.vbproj && dotnet build tests/dalsaNix.Tests.vbproj || exit 1
./start.sh &
service=$!
trap 'kill $service 2>/dev/null; wait $service' EXIT
for _ in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$PORT/etc/PlazaName/10" && break
  kill -0 $service 2>/dev/null || exit 1
  sleep 1
done
dotnet test tests/dalsaNix.Tests.vbproj --no-build
