#!/bin/sh
# Builds the program and its tests, installs the stand-ins beside the tests' TellaRo.exe and runs
# the tests under mono (in Xvfb where there is no display).
set -e
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo -v q
stubs/install.sh tests/bin/Debug/net48
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
cd tests/bin/Debug/net48
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then exec mono "$runner" Tests.dll -noshadow -parallel none; else exec xvfb-run -a mono "$runner" Tests.dll -noshadow -parallel none; fi
