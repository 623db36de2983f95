#!/usr/bin/env bash
# Builds everything and runs the tests under Mono; the last line is "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build tests/Apunte.Tests.vbproj -c Release -nologo -v q -p:BuildRoot="$PWD/build"
out="$PWD/build/Apunte.Tests/bin/Release/net48"
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
set +e
mono "$runner" "$out/Apunte.Tests.dll" -noshadow -parallel none -xml "$PWD/build/results.xml"
rc=$?
set -e
python3 - "$PWD/build/results.xml" <<'PY'
import sys, xml.etree.ElementTree as E
a = E.parse(sys.argv[1]).getroot().find('assembly')
print(f"{a.get('passed')} passed, {a.get('failed')} failed, {a.get('skipped')} skipped")
PY
exit $rc
