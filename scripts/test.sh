#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in on a free loopback port with a new data
# folder, runs the xunit tests under mono and xvfb-run, and stops the stand-in.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/setup.sh
work=$(mktemp -d)
export MONO_IOMAP=all MONO_REGISTRY_PATH="$work/registry"
export GALROVIK_SQL_PORT=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1",0)); print(s.getsockname()[1])')
mono stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe "$GALROVIK_SQL_PORT" "$work/data" sa 'Stand-in#1' src/Schema.sql > "$work/sql.log" 2>&1 &
standin=$!
trap 'kill $standin 2>/dev/null; rm -rf "$work"' EXIT
sleep 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
status=0
timeout 1200 xvfb-run -a mono "$runner" tests/GALROVIK.Tests/bin/Debug/net48/GALROVIK.Tests.dll -parallel none -noshadow -verbose | tee "$work/out.txt" || status=$?
summary=$(grep -oE 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$work/out.txt" | tail -1)
if [ -n "$summary" ]; then
  set -- $(echo "$summary" | grep -oE '[0-9]+')
  echo "tests: $(($1 - $2 - $3 - $4)) passed, $(($2 + $3)) failed, $4 skipped"
fi
exit $status
