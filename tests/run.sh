#!/usr/bin/env bash
# Builds the plug-in, the stand-ins and the tests, then runs the tests under Mono (in xvfb-run when there is no display).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/ArcMapClassElriMex.Tests.vbproj -nologo -v q -clp:ErrorsOnly
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
export MONO_IOMAP=all
xvfb=""; [ -n "${DISPLAY:-}" ] || xvfb="xvfb-run -a"
set +e
$xvfb mono "$runner" tests/bin/Debug/net48/ArcMapClassElriMex.Tests.dll -noshadow -xml /tmp/emx-tests.xml "$@"
rc=$?
set -e
if [ -f /tmp/emx-tests.xml ]; then
  python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse('/tmp/emx-tests.xml').getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {a.get('skipped')} skipped")
PY
fi
exit $rc
