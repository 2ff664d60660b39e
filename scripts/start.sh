#!/usr/bin/env bash
# Starts the program: builds, starts the GazOps stand-ins, then ArcMap's stand-in host
# (stubs/ArcMapHost) with the add-in (010), under the current display (Xvfb with openbox where
# there is none) and MONO_IOMAP=all. Options go to the host: -sr CODE sets the map's spatial
# reference (27700 unless given; 4326, 3857, 102100 and 102113 also project).
set -u
cd "$(dirname "$0")/.."
bash scripts/setup.sh || exit 1
dotnet build ZALLETIA.slnx -c Debug -nologo -v q -clp:ErrorsOnly || exit 1
source scripts/display.sh
gazops=""
# The GazOps stand-ins: the local driver where 008 looks for it, the gazetteer web service and
# login service on loopback (port GAZOPS_PORT, 8790 unless set).
mono stubs/GazOpsService/bin/Debug/GazOpsService.exe deploy >/dev/null
mono stubs/GazOpsService/bin/Debug/GazOpsService.exe "${GAZOPS_PORT:-8790}" & gazops=$!
trap '[ -n "$gazops" ] && kill "$gazops"' EXIT
mono stubs/ArcMapHost/bin/Debug/ArcMapHost.exe "$@" UniformGazetteerAddin/src/Config.esriaddinx UniformGazetteerAddin/src/bin/Debug
