#!/bin/bash
# Builds everything and runs the tests under Mono, with an X display; prints "N passed, N failed".
cd "$(dirname "$0")/.." || exit 1
export MONO_IOMAP=all
dotnet build telveLio.sln -v q -nologo || exit 1
OUT=$(mktemp)
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
xvfb-run -a mono "$RUNNER" tests/bin/Debug/net48/Tests.dll -parallel none 2>&1 | tee "$OUT"
RC=${PIPESTATUS[0]}
LINE=$(grep -E "Total: [0-9]+" "$OUT" | tail -1)
num() { echo "$LINE" | grep -oE "$1: [0-9]+" | grep -oE "[0-9]+"; }
FAILED=$(( $(num Failed) + $(num Errors) ))
echo "$(( $(num Total) - FAILED - $(num Skipped) )) passed, $FAILED failed, $(num Skipped) skipped"
exit $RC
