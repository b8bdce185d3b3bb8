#!/bin/bash
# Builds every part, starts the servers the tests need that are not running yet, runs all tests under
# Mono, stops the servers it started and prints "N passed, N failed". usage: bash scripts/test.sh [xunit.console options, e.g. -class Tests.LibraryTests]
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build All.slnx -v q -nologo || { echo "0 passed, 1 failed"; exit 1; }
# Only the servers that this run starts are stopped again: a group with all its ports answering is
# used as it is; one with some of them answering is completed by its start and left running.
. scripts/lib.sh
declare -A PORTS=([db]="3307 1433" [mail]="25 110 10053" [web]="${WEB_PORT:-80}")
started=""
for s in db mail web; do
  [ -f "scripts/$s.sh" ] || continue
  up=0 down=0
  for p in ${PORTS[$s]}; do if port_open "$p"; then up=1; else down=1; fi; done
  [ $down = 1 ] || { echo "$s already running, left running"; continue; }
  bash "scripts/$s.sh" start && [ $up = 0 ] && started="$s $started"
done
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
XML=$(mktemp --suffix=.xml)
timeout 1800 xvfb-run -a mono "$RUNNER" tests/bin/Debug/net48/Tests.dll -xml "$XML" -parallel none -noshadow "$@"
rc=$?
for s in $started; do bash "scripts/$s.sh" stop; done
read -r passed failed < <(grep -o '<assembly [^>]*>' "$XML" | awk '
  { for (i = 1; i <= NF; i++) { split($i, kv, "="); gsub(/[">]/, "", kv[2]); v[kv[1]] = kv[2] }
    p += v["passed"]; f += v["failed"] + v["errors"] }
  END { printf "%d %d\n", p, f }')
rm -f "$XML"
if [ "$rc" -ne 0 ] && [ "${failed:-0}" -eq 0 ]; then failed=1; fi
echo "${passed:-0} passed, ${failed:-1} failed"
exit $rc
