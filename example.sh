#!/usr/bin/env bash
# Builds the example and runs it with Mono against the SQL Server stand-in (stubs/SqlServer); an argument is its folder.
set -eu
cd "$(dirname "$0")"
dotnet build -v q -nologo example/Example.vbproj
stubs/SqlServer/with-server.sh mono example/bin/Debug/net48/Example.exe "$@"
