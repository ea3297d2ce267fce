#!/usr/bin/env bash
# Builds everything, then runs every test under Mono with an X display, one at a time, with HOME in
# a new temporary folder where the settings, profiles and reports land. Ends with "N passed, N failed".
cd "$(dirname "$0")/.."
bash build.sh || exit 1
console="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export HOME=$(mktemp -d)
MONO_IOMAP=all xvfb-run -a mono "$console" tests/bin/Debug/net48/SIExternal.Tests.dll -parallel none -noshadow -xml "$HOME/results.xml"
status=$?
python3 - "$HOME/results.xml" <<'PY' || status=1
import sys, xml.etree.ElementTree as tree
runs = tree.parse(sys.argv[1]).getroot().findall("assembly")
print("%d passed, %d failed" % (sum(int(a.get("passed")) for a in runs), sum(int(a.get("failed")) + int(a.get("errors", 0)) for a in runs)))
PY
exit $status
