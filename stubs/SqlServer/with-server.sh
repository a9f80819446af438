#!/usr/bin/env bash
# Stand-in for SQL Server, not SQL Server: installs Mono and Xvfb where they are missing, builds the stand-in,
# starts it on 127.0.0.1:1433 with a fresh data folder, runs the command given, then stops it.
set -eu
cd "$(dirname "$0")/../.."
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi
dotnet build -v q -nologo stubs/SqlServer/SqlServer.vbproj
data=$(mktemp -d)
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 "$data" &
server=$!
trap 'kill $server; rm -rf "$data"' EXIT
for _ in $(seq 100); do (echo >/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
"$@"
