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
    AxAxTable/tests/bin/Debug/net48/AxAxTable.Tests.dll \
    ACTPluginInstaller/tests/bin/Debug/net48/ACTPluginInstaller.Tests.dll | tee "$log" || status=$?
# The last line with a total (the grand total where there are several) counts.
awk '/Total:|TOTAL:/ { sub(/.*(Total|TOTAL):/, ""); gsub(/[^0-9 ]/, " "); split($0, n, " ") }
    END { print n[1] - n[2] - n[3] - n[4] " passed, " n[2] + n[3] " failed" }' "$log"
rm -f "$log"
exit $status
