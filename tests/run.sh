#!/usr/bin/env bash
# Builds the solution and runs the xunit tests under Mono inside a virtual X display, in a fresh
# HOME (registry store, %AppData%, profiles and company databases). Ends with "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build RenriRel.sln -c Release -nologo -v q || exit 1
out=tests/RenriRel.Tests/bin/Release/net48
export HOME=$(mktemp -d) MONO_IOMAP=all LANG=de_DE.UTF-8
timeout 3000 xvfb-run -a mono "$out/xunit.console.exe" "$out/RenriRel.Tests.dll" -parallel none -noshadow "$@" | tee "$HOME/xunit.log"
rc=${PIPESTATUS[0]}
line=$(grep -E "Total: [0-9]+" "$HOME/xunit.log" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
exit $rc
