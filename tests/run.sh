#!/bin/bash
# Builds AFPexplorer and its tests, then runs the tests under Mono (in Xvfb, for the forms).
set -e
cd "$(dirname "$0")/.."
dotnet build tests/AFPexplorer.Tests.vbproj -c Release -nologo -v q
export MONO_IOMAP=all
out=$(mktemp)
set +e
timeout 1200 xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
    tests/bin/Release/net48/AFPexplorer.Tests.dll -parallel none -appdomains denied 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
set -e
total=$(grep -oP 'Total: \K[0-9]+' "$out" | tail -1)
failed=$(grep -oP 'Failed: \K[0-9]+' "$out" | tail -1)
errors=$(grep -oP 'Errors: \K[0-9]+' "$out" | tail -1)
failed=$(( ${failed:-0} + ${errors:-0} ))
echo "$(( ${total:-0} - failed )) passed, $failed failed"
rm -f "$out"
exit $rc
