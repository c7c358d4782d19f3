#!/usr/bin/env bash
# Builds every project and runs all the tests under Mono; ends with "N passed, N failed".
set -u
cd "$(dirname "$0")"
dotnet build HealthMonitor.sln -nologo -v q || exit 1
. ./environment.sh "$(mktemp -d)"
out=$(mktemp)
${DISPLAY:+env} ${DISPLAY:-xvfb-run -a} mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/HealthMonitor.Tests.dll -noshadow -parallel none 2>&1 | tee "$out"
line=$(grep -E "Total: [0-9]+" "$out" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
[ -n "$line" ] || { total=0; failed=1; errors=0; skipped=0; }
failed=$((failed + errors))
echo "$((total - failed - skipped)) passed, $failed failed"
[ "$failed" = 0 ] && [ "$total" -gt 0 ]
