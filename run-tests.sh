#!/usr/bin/env bash
# Builds everything and runs both test suites under mono; ends with "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
bash stubs/native/build.sh || exit 1
bash stubs/ldap/start-slapd.sh || exit 1
for p in SecManSrv/src SecManSrv/tests SecManActiveDirectoryControl/src SecManActiveDirectoryControl/tests SecManActiveDirectoryControl/example; do
  [ -d "$p" ] || continue
  dotnet build "$p" -nologo -v q || exit 1
done
runner=$(ls -d ~/.nuget/packages/nunit.consolerunner/3.22.0/tools)/nunit3-console.exe
passed=0; failed=0
for t in SecManSrv/tests/bin/Debug/net48/SecManSrv.Tests.dll SecManActiveDirectoryControl/tests/bin/Debug/net48/SecManActiveDirectoryControl.Tests.dll; do
  out=$(cd "$(dirname "$t")" && xvfb-run -a mono "$runner" "$(basename "$t")" --inprocess --noresult 2>&1)
  echo "$out"
  line=$(echo "$out" | grep -m1 "Test Count:")
  p=$(echo "$line" | sed -n 's/.*Passed: \([0-9]*\).*/\1/p'); f=$(echo "$line" | sed -n 's/.*Failed: \([0-9]*\).*/\1/p')
  [ -n "$p" ] || { p=0; f=1; }
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
