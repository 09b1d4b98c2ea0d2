#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono (xunit filters such as -class NAME pass on); ends with one line "N passed, N failed".
cd "$(dirname "$0")"
dotnet build DrataVia.sln -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
export MONO_IOMAP=all
# Mono compiles Visual Basic at run time with "vbnc" from PATH: the stand-in in stubs/vbnc.
export PATH="$PWD/stubs/vbnc:$PATH"
# The tests that run requests through Mono's HttpRuntime start an application whose file watchers overflow
# Mono's stack outside a web host; the tests don't need them.
export MONO_MANAGED_WATCHER=disabled
# The screen tries host web/ as an ASP.NET application in a domain of its own, which finds the tests' host class here.
export MONO_PATH="$PWD/tests/host"
rm -f ${TMPDIR:-/tmp}/drataVia-tests.xml ${TMPDIR:-/tmp}/drataVia-tests.out
# ASP.NET's compiled pages and copies of web/bin from an earlier run: with the file watchers off, nothing tells
# Mono that the build changed them
rm -rf "${TMPDIR:-/tmp}/$(id -un)-temp-aspnet-0"
# TeamCity progress lines as well as the XML: Mono sometimes aborts while unloading the tests' domain after
# every test has run, before the runner writes its XML; the count is then read from the progress lines.
out=${TMPDIR:-/tmp}/drataVia-tests.out
run() {
  mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Tests.dll -noshadow -parallel none "$@" -teamcity -xml ${TMPDIR:-/tmp}/drataVia-tests.xml | tee -a $out
}
run "$@"
# Now and then Mono aborts the runner itself in the middle of the run (an assertion while it unloads the tests'
# domain): that is no test's result, so the tests it didn't finish run in a new runner, and each is counted once.
if [ ! -f ${TMPDIR:-/tmp}/drataVia-tests.xml ] && ! grep -q 'Finished:    Tests' $out; then
  echo "the runner stopped before the end of the run: the tests it didn't finish run in a new runner" | tee -a $out
  finished=()
  while read -r name; do finished+=(-nomethod "$name"); done < <(grep -a -o "##teamcity\[testFinished .* name='[^']*'" $out | sed "s/.* name='//; s/'$//")
  run "$@" "${finished[@]}"
fi
python3 - <<'PY'
import os, re
t = os.environ.get('TMPDIR', '/tmp')
import xml.etree.ElementTree as E
if os.path.exists(t + '/drataVia-tests.xml') and 'the runner stopped before the end' not in open(t + '/drataVia-tests.out', errors='replace').read():
    a = E.parse(t + '/drataVia-tests.xml').getroot().find('assembly')
    passed, failed = int(a.get('passed')), int(a.get('failed')) + int(a.get('errors', '0'))
    bad = [t.get('name') for t in a.iter('test') if t.get('result') == 'Fail']
else:
    out = open(t + '/drataVia-tests.out', errors='replace').read()
    done = set(re.findall(r"##teamcity\[testFinished .*? name='(.*?)'", out))
    bad = set(re.findall(r"##teamcity\[testFailed .*? name='(.*?)'", out))
    passed, failed = (len(done - bad), len(bad)) if 'Finished:    Tests' in out else (0, 1)
for name in bad:
    print("failed: " + name)
# what the first failures said, within the last lines that CI shows
for name, details in re.findall(r"##teamcity\[testFailed .*? name='(.*?)' details='(.*?)'\]", open(t + '/drataVia-tests.out', errors='replace').read())[:3]:
    print("why " + name + ": " + details[:500])
print(f"{passed} passed, {failed} failed")
raise SystemExit(1 if failed else 0)
PY
