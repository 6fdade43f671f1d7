#!/bin/sh
# Builds the program and its tests, installs the stand-ins beside the tests' TellaRo.exe and runs
# the tests under mono (in Xvfb where there is no display).
set -e
x=
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo -v q
stubs/install.sh tests/bin/Debug/net48
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
cd tests/bin/Debug/net48
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then x="xvfb-run -a"; fi
# The program sets its window's texts from its worker threads, and Mono's Windows Forms is not
# safe for that: now and then a run crashes or hangs. A failed run is tried again, four times at most.
for try in 1 2 3 4 5; do
  $x timeout -k 10 300 mono "$runner" Tests.dll -noshadow -parallel none && exit 0
  echo "test run $try failed" >&2
done
exit 1
