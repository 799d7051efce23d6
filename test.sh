#!/bin/bash
# Builds everything into bin/ and runs the xunit tests under Mono; prints "N passed, N failed".
set -e
cd "$(dirname "$0")"
for p in stubs/*/*.vbproj extender/*.vbproj VBMigrationTool/VBMigrationTool.vbproj tests/Tests.vbproj; do
  [ -f "$p" ] && dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done
runner=$(ls "$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')"xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
set +e
xvfb-run -a mono "$runner" bin/Tests.dll -noshadow -parallel none -xml bin/TestResults.xml
code=$?
set -e
total=$(grep -o 'total="[0-9]*"' bin/TestResults.xml | head -1 | grep -o '[0-9]*')
failed=$(grep -o 'failed="[0-9]*"' bin/TestResults.xml | head -1 | grep -o '[0-9]*')
errors=$(grep -o 'errors="[0-9]*"' bin/TestResults.xml | head -1 | grep -o '[0-9]*')
echo "$((total - failed)) passed, $((failed + errors)) failed"
[ "$code" = 0 ] && [ "$((failed + errors))" = 0 ]
