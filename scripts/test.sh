#!/usr/bin/env bash
# Builds the tests, builds and starts the site through scripts/start.sh (with a fresh
# database), runs the tests under Mono and stops the site again.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$top/tests/Tests.vbproj" -nologo -v q
trap '"$top/scripts/stop.sh"' EXIT
"$top/scripts/stop.sh"
"$top/scripts/start.sh" --fresh
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" "$top/tests/bin/Tests.dll"
