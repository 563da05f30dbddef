#!/bin/bash
# Builds and runs the tests in tests/ against the site that ./start.sh starts, then stops what it started.
cd "$(dirname "$0")"
stop() {
  for f in run/*.pid; do [ -e "$f" ] && kill "$(cat "$f")" 2>/dev/null; done
  for f in run/*.pid; do
    [ -e "$f" ] || continue
    while kill -0 "$(cat "$f")" 2>/dev/null; do sleep 0.2; done
    rm -f "$f"
  done
}
trap stop EXIT
./start.sh || exit 1
dotnet build tests/ReportPortalSDK.Tests.vbproj -nologo -v q || exit 1
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/ReportPortalSDK.Tests.dll
