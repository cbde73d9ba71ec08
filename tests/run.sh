#!/usr/bin/env bash
# Builds both parts, the stand-in sensor and the tests, then runs the tests under Mono (needs an X display).
set -e
cd "$(dirname "$0")/.."
dotnet build tests/RenmeDex.Tests -nologo -v q -clp:ErrorsOnly
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
log=$(mktemp)
status=0
mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/RenmeDex.Tests/bin/Debug/net48/RenmeDex.Tests.dll -parallel none -noshadow >"$log" 2>&1 || status=$?
grep -v '^SendCommand->' "$log"
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' "$log" | tail -1 | awk -F'[:,] *' '{ print $2 - $4 - $6 " passed, " $4 + $6 " failed" }'
rm -f "$log"
exit $status
