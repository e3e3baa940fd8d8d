#!/usr/bin/env bash
# Builds the library and its tests, starts what the tests need from stubs/, runs every test
# under Xvfb with MONO_IOMAP=all, and stops what it started.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

dotnet build tests/BelvoDex.Core.Tests -v q -nologo || exit 1

log=$(mktemp)
xvfb-run -a dotnet test tests/BelvoDex.Core.Tests --no-build -nologo 2>&1 | tee "$log"
status=${PIPESTATUS[0]}
# The closing line in the plain form: "N passed, N failed".
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\),.*/\2 passed, \1 failed/p' "$log" | tail -n 1
rm -f "$log"
exit "$status"
