#!/bin/bash
# Builds both parts and the tests, runs them under Mono and ends with "N passed, N failed".
cd "$(dirname "$0")/.." || exit 1
dotnet build Tests/Tests.vbproj || exit 1
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe Tests/bin/Debug/net48/Tests.dll | tee /tmp/xunit-summary.txt
status=${PIPESTATUS[0]}
total=$(grep -o 'Total: [0-9]*' /tmp/xunit-summary.txt | grep -o '[0-9]*')
failed=$(grep -o 'Failed: [0-9]*' /tmp/xunit-summary.txt | grep -o '[0-9]*')
echo "$((${total:-0} - ${failed:-0})) passed, ${failed:-0} failed"
[ "$status" -eq 0 ] && [ -n "$total" ]
