#!/bin/bash
# Builds the installer's tests (Release) and runs them under Mono in a virtual X display.
# Run from the repository root. Results go to TestResults/installer-results.xml.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Installer.Tests/Installer.Tests.vbproj -c Release -v q -nologo
OUT=$PWD/tests/Installer.Tests/bin/Release/net48
RES=$PWD/TestResults/installer-results.xml
RUNNER=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
TMP=$(mktemp -d)
trap 'rm -rf "$TMP"' EXIT
mkdir -p TestResults "$TMP/data" "$TMP/windir/fonts"
rc=0
LD_LIBRARY_PATH=$OUT MONO_IOMAP=all XDG_DATA_HOME=$TMP/data windir=$TMP/windir \
    xvfb-run -a -s "-screen 0 1024x768x24" mono "$RUNNER" "$OUT/Installer.Tests.exe" -xml "$RES" || rc=$?
python3 -c "import sys,xml.etree.ElementTree as E;a=E.parse(sys.argv[1]).getroot().find('assembly');print(a.get('passed')+' passed, '+a.get('failed')+' failed')" "$RES" || rc=1
exit $rc
