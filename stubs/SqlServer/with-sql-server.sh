#!/usr/bin/env bash
# Stand-in for Microsoft SQL Server: builds it, starts it on 127.0.0.1:PORT with a data folder of
# its own, runs the command with SQL_SERVER=127.0.0.1,PORT and NTLM_USER_FILE set (the Windows user
# that Integrated Security signs in as), then stops it. Usage: with-sql-server.sh PORT COMMAND...
set -u
here=$(cd "$(dirname "$0")" && pwd)
port=$1
shift
dotnet build "$here" -v q -nologo > /dev/null || exit 1
data=$(mktemp -d)
dotnet "$here/bin/Debug/net10.0/SqlServer.dll" "$port" "$data/sqldata" > "$data/sqlserver.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$data"' EXIT
for _ in $(seq 50); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
export SQL_SERVER="127.0.0.1,$port" NTLM_USER_FILE="$data/ntlm-users"
echo "BELVODEX:$(whoami):password" > "$NTLM_USER_FILE"
"$@"
