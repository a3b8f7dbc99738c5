#!/usr/bin/env bash
# Builds every project of SOLDEREX.slnx, then runs all tests under Mono and prints "N passed, N failed".
# Fails when the build fails, when a test fails, and when no test ran.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build SOLDEREX.slnx -nologo -v q -clp:ErrorsOnly
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# The code writes under the user's profile: give tests a fresh one.
export MONO_IOMAP=all HOME="$(mktemp -d)" TMPDIR="$(mktemp -d)"
cd tests/bin/Debug/net48
status=0
mono "$runner" Tests.dll -noshadow -parallel none -xml "$TMPDIR/results.xml" || status=$?
read -r total passed failed errors < <(python3 -c 'import sys,xml.etree.ElementTree as E
a=E.parse(sys.argv[1]).getroot().find("assembly")
print(a.get("total"), a.get("passed"), a.get("failed"), a.get("errors"))' "$TMPDIR/results.xml")
echo "$passed passed, $failed failed"
[ "$total" -gt 0 ] || { echo "no test ran"; exit 1; }
[ "$status" -eq 0 ] && [ "$failed" -eq 0 ] && [ "$errors" -eq 0 ]
