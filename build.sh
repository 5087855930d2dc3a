#!/usr/bin/env bash
# Builds every project of the suite and runs every test.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build ImpressionSuite.sln -c Release
dotnet test ImpressionSuite.sln -c Release --no-build
# Tests of the Mono (net48) side run under Mono's xunit console, where a project builds them.
for t in tests/*.Tests/bin/Release/net48/*.Tests.dll; do
  [ -e "$t" ] || continue
  runner=$(ls ~/.nuget/packages/xunit.runner.console/*/tools/net48/xunit.console.exe | tail -1)
  xvfb-run -a mono "$runner" "$t"
done
