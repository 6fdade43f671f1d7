#!/bin/sh
# Builds TellaRo, installs the stand-ins beside TellaRo.exe and starts it. Without
# TELLARO_DEVICES it first makes a new sample devices folder and registry under sample/.
set -e
cd "$(dirname "$0")"
dotnet build src/TellaRo.vbproj -nologo -v q
prog=$(pwd)/src/bin/Debug/net48
stubs/install.sh "$prog"
if [ -z "$TELLARO_DEVICES" ]; then
    export TELLARO_DEVICES="$(pwd)/sample/devices" MONO_REGISTRY_PATH="$(pwd)/sample/registry"
    rm -rf sample/registry
    stubs/sample-devices.sh "$TELLARO_DEVICES" "$prog"
fi
# The program clears an earlier run's leftovers from the Documents folder, which on Windows is the
# working root when that is on C:. Here it works in /Briveria/RecoveryDVD, made its Documents folder.
export MONO_IOMAP=all HOME=/Briveria/RecoveryDVD
cd "$prog"
if [ -n "$DISPLAY" ]; then exec mono TellaRo.exe; else exec xvfb-run -a mono TellaRo.exe; fi
