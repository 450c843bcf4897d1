#!/bin/sh
# Builds every part, its stand-ins and examples; "./build.sh test" also runs all tests under Mono.
set -e
cd "$(dirname "$0")"
dotnet build All.sln -nologo -v q -clp:ErrorsOnly
[ "$1" = test ] || exit 0
export MONO_IOMAP=all
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
mkdir -p out
status=0
for tests in tests/*/bin/Debug/net48/*Tests.dll; do
  name=$(basename "$tests" .dll)
  xvfb-run -a mono "$runner" "$tests" -parallel none -noshadow -xml "out/$name.xml" || status=1
done
python3 - out/*Tests.xml <<'PY'
import sys, xml.etree.ElementTree as ET
passed = failed = skipped = 0
for f in sys.argv[1:]:
    for a in ET.parse(f).getroot().iter("assembly"):
        passed += int(a.get("passed")); failed += int(a.get("failed")) + int(a.get("errors", 0)); skipped += int(a.get("skipped"))
print(f"{passed} passed, {failed} failed, {skipped} skipped")
PY
exit $status
