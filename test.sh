#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono; ends with one line "N passed, N failed".
cd "$(dirname "$0")"
dotnet build DrataVia.sln -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
export MONO_IOMAP=all
rm -f /tmp/drataVia-tests.xml
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Tests.dll -noshadow -parallel none -xml /tmp/drataVia-tests.xml
rc=$?
[ -f /tmp/drataVia-tests.xml ] || { echo "0 passed, 1 failed"; exit 1; }
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse('/tmp/drataVia-tests.xml').getroot().find('assembly')
print(f"{a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors', '0'))} failed")
PY
exit $rc
