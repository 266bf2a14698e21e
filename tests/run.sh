#!/usr/bin/env bash
# Builds the library, the example and the tests, then runs every test under Mono in a virtual X
# display. Ends with a line "N passed, N failed"; fails when a test fails or none ran.
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build examples/TrendExample.vbproj -nologo -v:q -clp:ErrorsOnly || exit 1
dotnet build tests/TrendTests.vbproj -nologo -v:q -clp:ErrorsOnly || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
out=$(mktemp)
xvfb-run -a mono "$runner" tests/bin/Debug/net48/TrendTests.dll 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
read -r total errors failed skipped < <(sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' "$out" | tail -1)
rm -f "$out"
total=${total:-0}; failed=$(( ${failed:-0} + ${errors:-0} ))
echo "$(( total - failed - ${skipped:-0} )) passed, $failed failed"
[ "$rc" -eq 0 ] && [ "$total" -gt 0 ] && [ "$failed" -eq 0 ]
