#!/bin/bash
# Builds the solution and runs every test under Mono (xunit console runner, under Xvfb).
set -eu
cd "$(dirname "$0")/.."
dotnet build Solrara.sln -nologo -v q
NUGET=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
cd tests/bin/Debug/net48
rc=0
# The tests get their own HOME, so Mono's registry and certificate store are theirs.
TEST_HOME=$(mktemp -d)
HOME="$TEST_HOME" MONO_IOMAP=all xvfb-run -a mono "$NUGET/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" Tests.dll -noshadow -parallel none -xml results.xml "$@" || rc=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("results.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {int(a.get('skipped'))} skipped")
PY
exit $rc
