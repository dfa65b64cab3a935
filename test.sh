#!/usr/bin/env bash
# Builds every project in BackEnd.sln and runs every test assembly under Mono.
# Prints one closing line: "tests: N passed, M failed". Exits non-zero on a build or test failure.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build BackEnd.sln -c Release -nologo -v q || { echo "tests: 0 passed, 0 failed"; echo "build failed"; exit 1; }
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
passed=0; failed=0; rc=0
for dll in tests/*/bin/Release/net48/*.Tests.dll; do
  [ -f "$dll" ] || continue
  out=$(cd "$(dirname "$dll")" && mono "$runner" "$(basename "$dll")" -noshadow -parallel none 2>&1)
  r=$?
  echo "$out"
  line=$(echo "$out" | grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' | tail -1)
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  if [ -z "$line" ]; then failed=$((failed+1)); rc=1; continue; fi
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
  [ $r -eq 0 ] || rc=1
done
echo "tests: $passed passed, $failed failed"
exit $rc
