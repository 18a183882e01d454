#!/usr/bin/env bash
# Builds the library, the example and the SQL Server stand-in, starts the stand-in on
# 127.0.0.1:14330 over a new SQLite file, and runs the example against it.
set -e
cd "$(dirname "$0")/.."
dotnet build example/Example.vbproj -v q -nologo >/dev/null
dotnet build stubs/SqlServer/SqlServer.vbproj -v q -nologo >/dev/null
db=$(mktemp -u /tmp/toolsfun-example-XXXXXX.db)
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 "$db" &
server=$!
trap 'kill $server; rm -f "$db"*' EXIT
sleep 2
cd example && MONO_IOMAP=all mono bin/Debug/net48/Example.exe
