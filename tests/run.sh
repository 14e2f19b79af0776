#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/TalteNex.Tests/TalteNex.Tests.vbproj -nologo -v q -clp:NoSummary
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
out=$(mktemp)
# the tests start the program: give them a home folder of their own for its settings and files
export HOME=$(mktemp -d) MONO_IOMAP=all
status=0
xvfb-run -a mono "$runner" tests/TalteNex.Tests/bin/Debug/net48/TalteNex.Tests.dll -noshadow 2>&1 | tee "$out" || status=$?
# the plain closing line: N passed, N failed
python3 - "$out" <<'PY'
import re, sys
m = re.search(r"Total: (\d+), Errors: (\d+), Failed: (\d+), Skipped: (\d+)", open(sys.argv[1], encoding="utf-8", errors="replace").read())
if m:
    total, errors, failed, skipped = map(int, m.groups())
    print(f"{total - errors - failed - skipped} passed, {failed + errors} failed, {skipped} skipped")
PY
exit $status
