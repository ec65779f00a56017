#!/usr/bin/env bash
# Builds everything and runs all the tests under Mono, on a virtual display with a window manager.
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build dvdcollection.sln -v q -nologo || exit 1
export MONO_IOMAP=all
# The web stand-in answers for the four sites that the window reads, as their proxy.
mono stubs/Web/bin/Debug/net48/Web.exe 18089 > /tmp/dvdweb.log 2>&1 &
web=$!
trap 'kill $web' EXIT
export http_proxy=http://127.0.0.1:18089
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
# The whole run takes well under a minute. Now and then Mono's X11 driver stalls on a fresh
# display; a run that stalls is stopped after five minutes and started once more.
for try in 1 2; do
  xvfb-run -a -s "-screen 0 1024x768x24" bash -c "twm & sleep 1; timeout 300 mono '$runner' tests/bin/Debug/net48/Tests.dll -parallel none -verbose" | tee /tmp/dvdtests.log
  status=${PIPESTATUS[0]}
  [ "$status" = 124 ] || break
  echo "The test run stalled in: $(grep -a STARTING /tmp/dvdtests.log | tail -1)"
done
summary=$(grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*" /tmp/dvdtests.log | tail -1)
read -r total errors failed skipped <<<"$(echo "$summary" | grep -o "[0-9]*" | tr '\n' ' ')"
[ -n "${total:-}" ] && echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
exit "$status"
