#!/usr/bin/env bash
# Builds everything and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
./build.sh
status=0
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe tests/bin/Debug/net48/Tests.dll | tee out.log || status=$?
awk -F'[:,] *' '/Total:/ { print $2-$4-$6-$8 " passed, " $4+$6 " failed, " $8 " skipped" }' out.log
rm -f out.log
exit $status
