#!/usr/bin/env bash
# Builds the library and its tests, starts what the tests need from stubs/ (the SQL Server
# stand-in on 127.0.0.1), runs every test under Xvfb with MONO_IOMAP=all, and stops what it started.
set -u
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

# Mono's registry and event log, kept in the run's own folder.
export HOME="$work/home" MONO_REGISTRY_PATH="$work/registry" MONO_EVENTLOG_TYPE="local:$work/eventlog"
mkdir -p "$HOME"
xvfb-run -a mono --debug tests/BelvoDex.Core.Tests/bin/Debug/net48/BelvoDex.Core.Tests.exe
