#!/bin/bash
# Builds every part, starts the servers the tests need, runs all tests under Mono and prints
# "N passed, N failed". usage: bash scripts/test.sh [xunit.console options, e.g. -class Tests.LibraryTests]
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build All.slnx -v q -nologo || { echo "0 passed, 1 failed"; exit 1; }
started=""
for s in db mail web; do
  if [ -f "scripts/$s.sh" ]; then bash "scripts/$s.sh" start && started="$s $started"; fi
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
