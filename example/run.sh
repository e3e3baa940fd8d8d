#!/usr/bin/env bash
# Starts the SQL Server stand-in, runs the example against it, and stops the stand-in.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build stubs/SqlServer -v q -nologo > /dev/null || exit 1
dotnet build example -v q -nologo > /dev/null || exit 1
work=$(mktemp -d)
port=${SQL_SERVER_PORT:-14331}
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$port" "$work/sqldata" > "$work/sqlserver.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$work"' EXIT
for _ in $(seq 50); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
export NTLM_USER_FILE="$work/ntlm-users"
echo "BELVODEX:$(whoami):password" > "$NTLM_USER_FILE"
mkdir "$work/databases"
mono example/bin/Debug/net48/Example.exe "127.0.0.1,$port" "$work/databases"
