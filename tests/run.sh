#!/usr/bin/env bash
# Builds the solution and runs the tests with Mono under Xvfb (its own errors shown); the last line reads 'N passed, N failed'.
# Arguments go to the xunit console (e.g. -class WarehouseInventory.Tests.LibraryTests).
set -u
cd "$(dirname "$0")/.."
if ! dotnet build WarehouseInventory.sln -nologo -v q; then
    echo "0 passed, 1 failed"
    exit 1
fi
export MONO_IOMAP=all
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
out=$(mktemp)
xvfb-run -a -e /dev/stderr mono "$runner" tests/WarehouseInventory.Tests/bin/Debug/net48/WarehouseInventory.Tests.dll -parallel none "$@" 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
sum=$(grep -E 'Total: [0-9]+' "$out" | tail -n 1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$sum"); total=${total:-0}
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$sum"); failed=${failed:-0}
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$sum"); errors=${errors:-0}
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$sum"); skipped=${skipped:-0}
rm -f "$out"
[ -n "$sum" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
[ "$rc" -eq 0 ] && [ "$((failed + errors))" -eq 0 ]
