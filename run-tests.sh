#!/usr/bin/env bash
# Builds the library and its tests, starts what the tests need from stubs/ (the SQL Server
# stand-in on 127.0.0.1), runs every test under Xvfb with MONO_IOMAP=all, and stops what it started.
set -u
cd "$(dirname "$0")"
dotnet build tests/BelvoDex.Core.Tests -v q -nologo || exit 1

# Mono's registry and event log are kept in the run's own folder.
work=$(mktemp -d)
trap 'rm -rf "$work"' EXIT
mkdir "$work/home"
export MONO_IOMAP=all HOME="$work/home" MONO_REGISTRY_PATH="$work/registry" MONO_EVENTLOG_TYPE="local:$work/eventlog"
stubs/SqlServer/with-sql-server.sh "${SQL_SERVER_PORT:-14330}" \
    xvfb-run -a mono --debug tests/BelvoDex.Core.Tests/bin/Debug/net48/BelvoDex.Core.Tests.exe
