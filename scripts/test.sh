#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono, with a virtual display.
set -e
cd "$(dirname "$0")/.."
dotnet build TelraVex.slnx -v q -nologo
export MONO_IOMAP=all Temp=/tmp
scripts/servers.sh start
trap 'scripts/servers.sh stop' EXIT
# the sample INI, with its folders (OrdersFolder, ScanImageFolder) moved into this checkout and emptied
rm -rf .servers/telravex
for d in */tests/bin/Debug/net48; do
  sed "s#/tmp/telravex#$PWD/.servers/telravex#g" 003_TelraVex/src/TelraVex_INI.xml >"$d/TelraVex_INI.xml"; rm -f "$d"/TelraVex_LogNum*.txt
done
rc=0
# without shadow copies, so the program's folder (My.Application.Info.DirectoryPath) is the test folder, as it is the exe's folder when run
for t in */tests/bin/Debug/net48/*.Tests.dll; do
  (cd "$(dirname "$t")" && xvfb-run -a mono xunit.console.exe "$(basename "$t")" -noshadow) || rc=1
done
exit $rc
