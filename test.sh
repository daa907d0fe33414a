#!/usr/bin/env bash
# Builds everything and runs the tests: the library's under Mono, the app's under Mono and Xvfb.
# The tests start the cloud stand-in (stubs/CloudStandIn) themselves where they need it.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build EvacCloudConnect.sln
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
for tests in tests/*/bin/Debug/net48/*.Tests.dll; do
  xvfb-run -a -s "-screen 0 1280x800x24" mono "$runner" "$tests" || status=1
done
exit $status
