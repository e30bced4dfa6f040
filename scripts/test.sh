#!/usr/bin/env bash
# Builds the site, the MongoDB stand-in and the tests, and runs the tests under Mono (they start the
# site themselves, as scripts/start.sh does).
set -eu
here=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$here/tests/Tests.vbproj" -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
set +e
mono "$runner" "$here/tests/bin/Tests.dll" -parallel none -xml "$here/tests/bin/result.xml" "$@"
rc=$?
set -e
total=$(grep -o 'total="[0-9]*"' "$here/tests/bin/result.xml" | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' "$here/tests/bin/result.xml" | head -1 | tr -dc 0-9)
echo "$((total - failed)) passed, $failed failed"
exit $rc
