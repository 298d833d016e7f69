#!/bin/bash
# Builds every project of Program.slnx, then runs all tests with xunit's console runner under
# Mono and Xvfb, and ends with the line "N passed, N failed".
set -eo pipefail
cd "$(dirname "$0")"
dotnet build Program.slnx
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
log=$(mktemp)
status=0
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    001_AxAxTable/tests/bin/Debug/net48/AxAxTable.Tests.dll | tee "$log" || status=$?
# The last "Total:" line is the grand total.
grep 'Total:' "$log" | tail -1 | tr -dc '0-9,\n' | awk -F, '{ print $1 - $2 - $3 - $4 " passed, " $2 + $3 " failed" }'
rm -f "$log"
exit $status
