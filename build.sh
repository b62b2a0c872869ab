#!/bin/sh
# Builds the three programs and the stand-ins into bin/, the product folder, then runs every test
# under Mono. It needs an X display in DISPLAY and cupsd with the queue that .ci/run sets up.
set -e
cd "$(dirname "$0")"
dotnet build cp30.slnx
export MONO_IOMAP=all ComSpec="$PWD/stubs/cmd"
tests=$(ls */test/bin/Debug/net48/*.Tests.dll)
# The tests of the argument rules read these runner arguments.
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" $tests -parallel none -noshadow
