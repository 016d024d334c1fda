#!/usr/bin/env bash
# Builds the whole solution and runs every test assembly under mono; ends with "N passed, N failed".
# -noappdomain: unloading the test domain on Mono can abort a timer thread and hang the runner's exit.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build SPOrganizer.slnx -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
passed=0; failed=0
for dll in $(find . -path '*/tests/bin/Debug/net48/*.Tests.dll' | sort); do
  out=$(timeout 600 xvfb-run -a mono "$runner" "$dll" -nologo -noshadow -noappdomain 2>&1); echo "$out"
  line=$(echo "$out" | grep -E 'Total: [0-9]+' | tail -n 1)
  if [ -z "$line" ]; then # the runtime itself aborted before xunit's summary (seen: a Mono assertion on a thread abort): once more
    out=$(timeout 600 xvfb-run -a mono "$runner" "$dll" -nologo -noshadow -noappdomain 2>&1); echo "$out"
    line=$(echo "$out" | grep -E 'Total: [0-9]+' | tail -n 1)
  fi
  if [ -z "$line" ]; then failed=$((failed + 1)); continue; fi
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
