#!/usr/bin/env bash
# Builds the library and its tests, starts what the tests need from stubs/ (the SQL Server
# stand-in on 127.0.0.1), runs every test under Xvfb with MONO_IOMAP=all, and stops what it started.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

dotnet build stubs/SqlServer -v q -nologo || exit 1
dotnet build tests/BelvoDex.Core.Tests -v q -nologo || exit 1

work=$(mktemp -d)
port=${SQL_SERVER_PORT:-14330}
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$port" "$work/sqldata" > "$work/sqlserver.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$work"' EXIT
for _ in $(seq 50); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done

# The SQL Server the tests use, and the Windows user that Integrated Security signs in as.
export BELVODEX_TEST_SQL_SERVER="127.0.0.1,$port"
export NTLM_USER_FILE="$work/ntlm-users"
echo "BELVODEX:$(whoami):password" > "$NTLM_USER_FILE"

log="$work/test.log"
xvfb-run -a dotnet test tests/BelvoDex.Core.Tests --no-build -nologo 2>&1 | tee "$log"
status=${PIPESTATUS[0]}
# The closing line in the plain form: "N passed, N failed".
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\),.*/\2 passed, \1 failed/p' "$log" | tail -n 1
exit "$status"
