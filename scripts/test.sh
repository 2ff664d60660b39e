#!/usr/bin/env bash
# Installs what the machine lacks, restores and builds the solution, runs every test project under
# Mono (Windows Forms tests under Xvfb with openbox), and ends with the line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
bash scripts/setup.sh || exit 1
dotnet build ZALLETIA.slnx -c Debug -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
source scripts/display.sh
runner="$(ls -d ${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe"
passed=0; failed=0; rc=0
for dll in tests/*/bin/Debug/*.Tests.dll; do
  out=$(mono "$runner" "$dll" -noshadow -parallel none 2>&1); r=$?
  echo "$out"
  sum=$(echo "$out" | grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" | tail -1)
  if [ -z "$sum" ]; then failed=$((failed+1)); rc=1; continue; fi
  t=$(echo "$sum" | sed -E 's/.*Total: ([0-9]+).*/\1/'); e=$(echo "$sum" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  f=$(echo "$sum" | sed -E 's/.*Failed: ([0-9]+).*/\1/'); s=$(echo "$sum" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed+t-f-s)); failed=$((failed+f+e))
  [ $r -ne 0 ] && rc=1
done
echo "$passed passed, $failed failed"
[ $failed -eq 0 ] && exit $rc || exit 1
