#!/usr/bin/env bash
# Builds every project of the suite and runs every test.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
log=$(mktemp)
dotnet build ImpressionSuite.sln -c Release
dotnet test ImpressionSuite.sln -c Release --no-build 2>&1 | tee "$log"
# Tests of the Mono (net48) side run under Mono's xunit console, where a project builds them.
for t in tests/*.Tests/bin/Release/net48/*.Tests.dll; do
  [ -e "$t" ] || continue
  packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')
  runner=$(ls "$packages"/xunit.runner.console/*/tools/net48/xunit.console.exe | tail -1)
  xvfb-run -a mono "$runner" "$t" 2>&1 | tee -a "$log"
done
# One closing line over all runners.
python3 - "$log" <<'PY'
import re, sys
t = open(sys.argv[1], errors="replace").read()
p = f = s = 0
for m in re.finditer(r"Failed:\s+(\d+), Passed:\s+(\d+), Skipped:\s+(\d+)", t):
    f += int(m[1]); p += int(m[2]); s += int(m[3])
for m in re.finditer(r"Total: (\d+), Errors: (\d+), Failed: (\d+), Skipped: (\d+)", t):
    p += int(m[1]) - int(m[2]) - int(m[3]) - int(m[4]); f += int(m[2]) + int(m[3]); s += int(m[4])
print(f"{p} passed, {f} failed, {s} skipped")
sys.exit(1 if f else 0)
PY
