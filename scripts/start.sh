#!/usr/bin/env bash
# Starts TelraVex from its output folder (the INI sits beside the exe), under the display in $DISPLAY or a virtual one.
cd "$(dirname "$0")/../003_TelraVex/src/bin/Debug/net48"
export MONO_IOMAP=all Temp=${Temp:-/tmp}
if [ -n "$DISPLAY" ]; then exec mono TelraVex.exe; else exec xvfb-run -a mono TelraVex.exe; fi
