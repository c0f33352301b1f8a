#!/bin/bash
# Starts the site (../start.sh), builds the tests and runs them under mono with xunit's console runner;
# prints "N passed, N failed" and fails when a test fails.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=${EMR_RUN:-/tmp/emr-run}
bash "$ROOT/start.sh"
dotnet build "$ROOT/tests/Tests.vbproj" -c Release -v q -nologo -clp:ErrorsOnly >"$RUN/testbuild.log" || { cat "$RUN/testbuild.log"; exit 1; }
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe)
rm -f "$ROOT/site/Logs/Error.log"
set +e
mono "$RUNNER" "$ROOT/tests/bin/Release/net48/Tests.dll" -xml "$RUN/results.xml" -noappdomain "$@"
set -e
passed=$(grep -o 'passed="[0-9]*"' "$RUN/results.xml" | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' "$RUN/results.xml" | head -1 | tr -dc 0-9)
echo "$passed passed, $failed failed"
[ "$failed" = "0" ] && [ "$passed" -gt 0 ]
