#!/bin/bash
# Builds both parts and the tests, runs them (the web tests through Apache + mod_mono) under Mono and ends with "N passed, N failed".
cd "$(dirname "$0")/.." || exit 1
dotnet build Tests/Tests.vbproj || exit 1
# The web tests serve both parts through Apache, whose workers run as www-data: they read the web
# roots and write part 001's App_Data.
chmod -R o+rX . && d=$PWD && while [ "$d" != / ]; do chmod o+x "$d"; d=$(dirname "$d"); done
mkdir -p 001_MicrosoftGrooveManagementServerU/src/App_Data && chown www-data 001_MicrosoftGrooveManagementServerU/src/App_Data
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe Tests/bin/Debug/net48/Tests.dll | tee /tmp/xunit-summary.txt
status=${PIPESTATUS[0]}
total=$(grep -o 'Total: [0-9]*' /tmp/xunit-summary.txt | grep -o '[0-9]*')
failed=$(grep -o 'Failed: [0-9]*' /tmp/xunit-summary.txt | grep -o '[0-9]*')
echo "$((${total:-0} - ${failed:-0})) passed, ${failed:-0} failed"
[ "$status" -eq 0 ] && [ -n "$total" ]
