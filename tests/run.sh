#!/usr/bin/env bash
# Builds the program and the tests, then runs the tests under Xvfb with the com4 stand-in loaded.
set -e
cd "$(dirname "$0")"
dotnet build Tests.vbproj
out="$PWD/bin/Debug/net48"
LD_PRELOAD="$out/libcom4.so" xvfb-run -a mono ~/.nuget/packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe --noresult "$out/Tests.dll"
