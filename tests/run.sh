#!/usr/bin/env bash
# Builds the program and the tests, runs them with xunit.console under Mono and Xvfb, and
# prints the closing line "N passed, N failed". Exits non-zero when a test fails.
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/DCUNIADJ2.Tests.vbproj -c Release -nologo -v q || exit 1
PACKAGES=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
RUNNER=$PACKAGES/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$RUNNER" tests/bin/Release/net48/DCUNIADJ2.Tests.exe -noshadow "$@" 2>&1 \
  | grep -v "Could not set X locale modifiers" | tee /tmp/dc_uni_adj2-tests.log
rc=${PIPESTATUS[0]}
summary=$(grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*" /tmp/dc_uni_adj2-tests.log | tail -1)
read -r total errors failed skipped <<<"$(echo "$summary" | grep -o "[0-9]*" | tr '\n' ' ')"
echo "$(( ${total:-0} - ${errors:-0} - ${failed:-0} - ${skipped:-0} )) passed, $(( ${errors:-0} + ${failed:-0} )) failed"
[ -n "$summary" ] && exit $rc || exit 1
