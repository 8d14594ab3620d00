#!/usr/bin/env bash
# Builds every project, starts the SQL Server stand-in when it is there, and runs all tests
# under Mono inside Xvfb. Prints "N passed, N failed" as its last line.
set -uo pipefail
cd "$(dirname "$0")/.."

dotnet build ConnectDealing.sln -nologo -v q || exit 1
if [ -f stubs/SqlServer/setup.sh ]; then
    bash stubs/SqlServer/setup.sh || exit 1
fi

RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
cd tests/bin/Debug
MONO_IOMAP=all timeout 1800 xvfb-run -a mono --debug "$RUNNER" Tests.dll -parallel none -noshadow 2>&1 | tee /tmp/xunit-output.txt
rc=${PIPESTATUS[0]}

summary=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" /tmp/xunit-output.txt | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
if [ -z "$summary" ]; then total=0; errors=1; failed=0; skipped=0; rc=1; fi
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
exit $rc
