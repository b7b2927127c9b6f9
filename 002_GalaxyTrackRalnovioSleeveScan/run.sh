#!/usr/bin/env bash
# Starts SleeveScan on this machine with both stand-ins: the reader module (stubs/ThingMagicReader,
# localhost:18001) and the Core service (stubs/CoreService, net.tcp://localhost:18002/CoreService).
# The stand-ins stop when the program exits. Arguments go to the program (e.g. /LogLevel:Debug).
# Needs a display (DISPLAY set, or run it under xvfb-run -a).
set -euo pipefail
cd "$(dirname "$0")/.."
out=bin/Debug/net48
dotnet build -v q -nologo -clp:NoSummary 002_GalaxyTrackRalnovioSleeveScan/src/GalaxyTrackRalnovioSleeveScan.vbproj
dotnet build -v q -nologo -clp:NoSummary stubs/ThingMagicReader/ThingMagicReader.vbproj
dotnet build -v q -nologo -clp:NoSummary stubs/CoreService/CoreService.vbproj

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
(cd stubs/ThingMagicReader/$out && exec mono ThingMagicReader.exe 18001 </dev/null) & pids+=($!)
(cd stubs/CoreService/$out && exec mono CoreService.exe </dev/null) & pids+=($!)
sleep 2

cd 002_GalaxyTrackRalnovioSleeveScan/src/$out
mono GalaxyTrackRalnovioSleeveScan.exe "$@"
