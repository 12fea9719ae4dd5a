#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs every test under Mono inside a
# virtual display (the tests create WinForms controls).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build src/DraviTec.vbproj -nologo -v q
dotnet build tests/DraviTec.Tests/DraviTec.Tests.vbproj -nologo -v q
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
results=tests/DraviTec.Tests/bin/Debug/results.xml
status=0
# The tests run with a scratch home, so per-user state of earlier runs (such as the folder Mono's
# file dialog remembers) plays no part; cups-pdf still writes to the real home's PDF folder.
scratch_home=$(mktemp -d)
ln -s "$HOME/PDF" "$scratch_home/PDF"
HOME="$scratch_home" xvfb-run -a -s "-screen 0 1600x1000x24" mono "$runner" tests/DraviTec.Tests/bin/Debug/DraviTec.Tests.dll -noshadow -parallel none -xml "$results" "$@" || status=$?
# The plain closing line, from the runner's XML report.
python3 -c 'import sys, xml.etree.ElementTree as E; a = E.parse(sys.argv[1]).getroot().find("assembly"); print("%d passed, %d failed" % (int(a.get("passed")), int(a.get("failed")) + int(a.get("errors"))))' "$results" || true
exit $status
