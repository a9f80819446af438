#!/usr/bin/env bash
# Builds the library and its tests and runs them under Xvfb against the SQL Server stand-in (stubs/SqlServer).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -v q -nologo tests/MydbDll.Tests.vbproj
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
status=0
stubs/SqlServer/with-server.sh xvfb-run -a mono "$runner" tests/bin/Debug/net48/MydbDll.Tests.dll | tee "$log" || status=$?
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" |
  { read -r total errors failed skipped && echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"; }
rm -f "$log"
exit $status
