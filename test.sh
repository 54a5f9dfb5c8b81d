#!/usr/bin/env bash
# Builds ZipLogs, its stand-ins and its tests, then runs the tests under Mono.
# Needs a display: DISPLAY set, or run as xvfb-run -a bash test.sh.
set -e
cd "$(dirname "$0")"
mkdir -p stubs/bin
gcc -shared -fPIC -o stubs/bin/libCANComm.so stubs/CANComm.c
dotnet build tests -c Release
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe)
export LD_LIBRARY_PATH="$PWD/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
# QdCan keeps its first board for the whole process, so the start-up without a board runs alone.
mono "$runner" tests/bin/Release/net48/ZipLogs.Tests.dll -notrait Category=NoCanBoard -parallel none -noappdomain
mono "$runner" tests/bin/Release/net48/ZipLogs.Tests.dll -trait Category=NoCanBoard -parallel none -noappdomain
