#!/usr/bin/env bash
# Installs what is missing, builds every part, starts the database and the stand-ins,
# runs all tests under Mono and ends with the line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
. scripts/services.sh
prepare
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
passed=0; failed=0
for dll in tests/*/bin/Debug/*Tests.dll; do
  out=$(mono "$runner" "$dll" 2>&1); echo "$out"
  line=$(grep -E "Total: [0-9]+" <<<"$out" | tail -1)
  if [[ -z $line ]]; then failed=$((failed + 1)); continue; fi
  t=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line")
  f=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
  e=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
  s=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
  passed=$((passed + t - f - e - s)); failed=$((failed + f + e))
done
echo "$passed passed, $failed failed"
((failed == 0 && passed > 0))
