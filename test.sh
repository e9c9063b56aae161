#!/usr/bin/env bash
# Builds the whole solution and runs every test assembly under tests/ with the xunit console
# runner under Mono (net10.0 test assemblies with dotnet). Prints "N passed, N failed" and exits non-zero when a test fails or none ran.
set -u
cd "$(dirname "$0")"
. db/db.env
export MONO_IOMAP=all MONO_REGISTRY_PATH="$PWD/.data/registry"
mkdir -p .data && rm -rf .data/registry && cp -r 011_CalneZo/settings/registry .data/registry
dotnet build Backend.slnx -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
[ -x scripts/db.sh ] && { scripts/db.sh start || { echo "0 passed, 1 failed"; exit 1; }; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
netrunner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net6.0/xunit.console.dll)
passed=0; failed=0
for dll in $(ls tests/*/bin/Debug/net48/*.Tests.dll tests/*/bin/Debug/net10.0/*.Tests.dll 2>/dev/null); do
  # Each test assembly starts on a fresh database, so one part's rows don't meet another's.
  scripts/db.sh reset >/dev/null || { failed=$((failed+1)); continue; }
  case "$dll" in  # net10.0 (006, PowerShell 7) runs with dotnet, the rest under Mono
    */net10.0/*) out=$(cd "$(dirname "$dll")" && DOTNET_ROLL_FORWARD=Major dotnet "$netrunner" "$(basename "$dll")" -parallel none -nocolor 2>&1) ;;
    *) out=$(cd "$(dirname "$dll")" && mono "$runner" "$(basename "$dll")" -noappdomain -parallel none 2>&1) ;;
  esac
  echo "$out"
  line=$(echo "$out" | grep -E 'Total: [0-9]+, Errors' | tail -1)
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  if [ -z "$line" ]; then failed=$((failed+1)); continue; fi
  passed=$((passed+t-f-s)); failed=$((failed+f+e))
done
[ -x scripts/db.sh ] && scripts/db.sh stop >/dev/null 2>&1
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
