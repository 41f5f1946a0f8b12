#!/usr/bin/env bash
# Builds everything, starts the example sites and their stand-ins, runs the tests under Mono, stops.
set -euo pipefail
cd "$(dirname "$0")"
trap './start.sh stop' EXIT
./start.sh
status=0
# -noappdomain: Mono can hang for good when it unloads the test AppDomain while a timer thread runs.
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe tests/bin/Debug/net48/Tests.dll -noappdomain | tee out/tests.log || status=$?
awk -F'[:,] *' '/Total:/ { print $2-$4-$6-$8 " passed, " $4+$6 " failed, " $8 " skipped" }' out/tests.log
exit $status
