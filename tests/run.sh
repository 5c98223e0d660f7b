#!/usr/bin/env bash
# Builds everything, then runs every test assembly under Mono with xunit's console runner and
# ends with one line "N passed, N failed". Run it under xvfb-run: the Go tests use a display.
set -u
cd "$(dirname "$0")/.."
dotnet build cyrevan.sln -v q -nologo || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
passed=0; failed=0
for asm in tests/*/bin/Debug/net48/*.Tests.dll; do
  MONO_IOMAP=all mono "$runner" "$asm" -noshadow -parallel none -xml "$asm.xml"
  read -r p f < <(python3 -c 'import sys,xml.etree.ElementTree as E
a=E.parse(sys.argv[1]).getroot().find("assembly")
print(int(a.get("passed")), int(a.get("failed"))+int(a.get("errors", 0)))' "$asm.xml" 2>/dev/null || echo "0 1")
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
