#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono, with a virtual display.
set -e
cd "$(dirname "$0")/.."
dotnet build TelraVex.slnx -v q -nologo
export MONO_IOMAP=all Temp=/tmp
scripts/servers.sh start
trap 'scripts/servers.sh stop' EXIT
rm -rf /tmp/telravex   # the sample INI's OrdersFolder and ScanImageFolder
for d in */tests/bin/Debug/net48; do cp 003_TelraVex/src/TelraVex_INI.xml "$d/"; rm -f "$d"/TelraVex_LogNum*.txt; done
rc=0
for t in */tests/bin/Debug/net48/*.Tests.dll; do
  (cd "$(dirname "$t")" && xvfb-run -a mono xunit.console.exe "$(basename "$t")") || rc=1
done
exit $rc
