#!/usr/bin/env bash
# Builds everything, starts the service, runs the tests, stops; ends with "N passed, N failed".
set -u
ROOT=$(cd "$(dirname "$0")" && pwd)
cd "$ROOT"
export MONO_IOMAP=all
# start.sh builds the service and the SQL Server stand-in; here only the test project is built
./start.sh || { echo "0 passed, 1 failed"; exit 1; }
dotnet build -nologo -v q -p:BuildProjectReferences=false tests/MilaTia.Tests/MilaTia.Tests.vbproj ||
  { ./start.sh stop; echo "build of the tests failed"; echo "0 passed, 1 failed"; exit 1; }
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mono "$RUNNER" tests/MilaTia.Tests/bin/Debug/net48/MilaTia.Tests.dll -noshadow -parallel none -xml /tmp/milatia/tests.xml | tee /tmp/milatia/tests.out
rc=${PIPESTATUS[0]}
./start.sh stop
python3 - /tmp/milatia/tests.xml "$rc" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find("assembly")
    passed, failed = int(a.get("passed")), int(a.get("failed")) + int(a.get("errors", 0))
except Exception:
    passed, failed = 0, 1
if sys.argv[2] != "0" and failed == 0: failed = 1
print(f"{passed} passed, {failed} failed")
sys.exit(1 if failed else 0)
PY
