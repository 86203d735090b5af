#!/usr/bin/env bash
# Builds everything (both parts, the stand-ins, the host example and the tests) and runs all tests
# under Mono; prints the totals as "N passed, N failed" and fails when a test fails.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build TRace.slnx -nologo -v q || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
if [ -z "${DISPLAY:-}" ] && command -v Xvfb >/dev/null; then
  Xvfb :99 -noreset -screen 0 1680x1050x24 >/dev/null 2>&1 &
  xvfb=$!
  export DISPLAY=:99
  for i in $(seq 50); do [ -e /tmp/.X11-unix/X99 ] && break; sleep 0.1; done
  trap 'kill $xvfb 2>/dev/null' EXIT
fi
passed=0; failed=0; status=0
for t in Part1Tests Part2Tests; do
  out=$(mono "$runner" "tests/$t/bin/Debug/net48/$t.dll" -noshadow -parallel none 2>&1) || status=1
  echo "$out"
  line=$(echo "$out" | grep -E "^ +$t +Total:" | tail -1)
  [ -z "$line" ] && { status=1; continue; }
  total=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/')
  fails=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  errors=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  skipped=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + total - fails - skipped))
  failed=$((failed + fails + errors))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
