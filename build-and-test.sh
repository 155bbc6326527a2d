#!/usr/bin/env bash
# Builds the whole program (Program.sln) and runs every test project under Mono.
# The last line is "N passed, N failed" for the whole run; the exit code is 0 only when all pass.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Program.sln -nologo -v q -clp:ErrorsOnly -p:Configuration=Debug || { echo "build failed"; exit 1; }

packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

# The program names Windows time zones ("Eastern Standard Time"); Mono finds a zone by its file
# name under TZDIR, so the run gets a zone folder holding the system's zones and those names.
tzdir=$(mktemp -d)
ln -s /usr/share/zoneinfo/* "$tzdir"/
for zone in "GMT Standard Time=Europe/London" "Eastern Standard Time=America/New_York"; do
  ln -s "/usr/share/zoneinfo/${zone#*=}" "$tzdir/${zone%%=*}"
done
export TZDIR=$tzdir
trap 'rm -rf "$tzdir"' EXIT

# Windows of WinForms tests open on a virtual display.
if [ -z "${DISPLAY:-}" ] && command -v Xvfb >/dev/null; then
  Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  xvfb=$!
  trap 'kill $xvfb 2>/dev/null; rm -rf "$tzdir"' EXIT
  export DISPLAY=:97
fi

passed=0; failed=0
results=$(mktemp -d)
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  [ -e "$dll" ] || continue
  xml="$results/$(basename "$dll").xml"
  # Mono at times aborts its timer thread, or hangs, while it unloads an assembly's test domain,
  # before the result file is written (a whole assembly runs in seconds here); such a run is run again.
  for attempt in 1 2 3; do
    out=$(timeout 300 mono "$runner" "$dll" -nologo -noshadow -parallel none -xml "$xml" 2>&1)
    [ -s "$xml" ] && break
  done
  echo "$out" | grep -E '\[FAIL\]|^\s+(Assert|Expected|Actual|at )|Total:' | head -200
  counts=$(python3 -c 'import sys, xml.etree.ElementTree as T
a = T.parse(sys.argv[1]).getroot().find("assembly")
print(int(a.get("passed")), int(a.get("failed")) + int(a.get("errors", "0")))' "$xml" 2>/dev/null)
  if [ -z "$counts" ]; then
    echo "$dll: the runner gave no result"; echo "$out" | tail -20
    failed=$((failed + 1)); continue
  fi
  passed=$((passed + ${counts% *})); failed=$((failed + ${counts#* }))
done
rm -rf "$results"
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
