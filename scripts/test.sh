#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono, with a virtual display.
set -e
cd "$(dirname "$0")/.."
dotnet build TelraVex.slnx -v q -nologo
export MONO_IOMAP=all Temp=/tmp
rc=0
for t in */tests/bin/Debug/net48/*.Tests.dll; do
  (cd "$(dirname "$t")" && xvfb-run -a mono xunit.console.exe "$(basename "$t")") || rc=1
done
exit $rc
