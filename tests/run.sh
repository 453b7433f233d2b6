#!/usr/bin/env bash
# Builds everything in the solution, then runs every test assembly under Mono (windows on a
# virtual X display). Ends with one line "N passed, N failed"; exits non-zero on any failure.
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build DivingOperations.slnx -c Release -nologo -v q || exit 1
# The SQL Server stand-in (stubs/SqlServer) for 001's SqlDbUtilities tests: it takes a free port,
# which the tests read from SQLSERVER_STANDIN_PORT; it is stopped when this script ends.
sqlout=$(mktemp)
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll >"$sqlout" 2>&1 &
sqlpid=$!
trap 'kill $sqlpid 2>/dev/null; rm -f "$sqlout"' EXIT
for _ in $(seq 300); do grep -q '^listening on' "$sqlout" && break; sleep 0.1; done
export SQLSERVER_STANDIN_PORT=$(sed -n 's/^listening on 127.0.0.1://p' "$sqlout")
# 004's serial tests open pseudo-terminals as serial ports: the shim stubs/SerialDevices/ptyshim.c
# lets Mono's modem-line ioctls succeed there; it is preloaded into the test process only.
mkdir -p stubs/SerialDevices/bin
gcc -shared -fPIC -o stubs/SerialDevices/bin/ptyshim.so stubs/SerialDevices/ptyshim.c -ldl || exit 1
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
xvfb-run -a env LD_PRELOAD="$PWD/stubs/SerialDevices/bin/ptyshim.so" mono "$runner" tests/*/bin/Release/net48/*Tests.dll -nologo -noappdomain 2>&1 | tee "$log"
sum() { grep -o "$1: *[0-9]*" "$log" | awk '{ n += $2 } END { print n + 0 }'; }
total=$(sum Total); failing=$(sum Failed); errors=$(sum Errors); skipped=$(sum Skipped)
rm -f "$log"
failed=$(( failing + errors ))
echo "$(( total - failing - skipped )) passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$total" -gt 0 ]
