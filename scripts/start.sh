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
# GAZOPS STAND-IN (issue 6, branch i6) -- the lead completes this line: start it in the
# background and keep its process id, as in: mono <its exe> & gazops=$!
trap '[ -n "$gazops" ] && kill "$gazops"' EXIT
mono stubs/ArcMapHost/bin/Debug/ArcMapHost.exe "$@" 010_UniformGazetteerAddin/src/Config.esriaddinx 010_UniformGazetteerAddin/src/bin/Debug
