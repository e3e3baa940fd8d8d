#!/usr/bin/env bash
# Starts the SQL Server stand-in, runs the example against it, and stops the stand-in.
set -u
cd "$(dirname "$0")/.."
dotnet build example -v q -nologo > /dev/null || exit 1
databases=$(mktemp -d)
trap 'rm -rf "$databases"' EXIT
MONO_IOMAP=all stubs/SqlServer/with-sql-server.sh "${SQL_SERVER_PORT:-14331}" \
    sh -c 'mono example/bin/Debug/net48/Example.exe "$SQL_SERVER" "$0"' "$databases"
