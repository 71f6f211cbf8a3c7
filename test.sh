#!/usr/bin/env bash
# Builds every part and runs all tests under Mono with xunit's console runner, inside a network
# namespace that has only loopback, so that no scan or request leaves the machine.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build 001_NationalInstrumentsLabVIEW/example/LabVIEWExample.csproj
dotnet build 002_axisClass/example/axisExample.vbproj
dotnet build 002_axisClass/tests/axisClass.Tests.vbproj
dotnet build 001_NationalInstrumentsLabVIEW/tests/LabVIEW.Tests.csproj
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0; failed=0
# -noappdomain: the LabVIEW tests call entry points through native pointers, which Mono
# refuses across domains
for tests in 001_NationalInstrumentsLabVIEW/tests/bin/Debug/net48/LabVIEW.Tests.dll 002_axisClass/tests/bin/Debug/net48/axisClass.Tests.dll; do
  status=0
  # loopback is brought up: Mono's Windows Forms wakes its X11 loop through a loopback socket
  unshare -n sh -c 'ip link set lo up && xvfb-run -a mono "$0" "$1" -noappdomain' "$runner" "$tests" | tee /tmp/xunit-$$.log || status=$?
  summary=$(grep -E 'Total: [0-9]+' /tmp/xunit-$$.log | tail -1)
  total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
  bad=$(( $(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary") + $(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary") ))
  passed=$(( passed + total - bad )); failed=$(( failed + bad ))
  [ "$status" -eq 0 ] || failed=$(( failed + (bad == 0) ))
done
rm -f /tmp/xunit-$$.log
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
