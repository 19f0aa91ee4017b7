#!/usr/bin/env bash
# Builds the viewer, the stand-ins and the tests, then runs the tests one at a time under Mono
# on a virtual display.
set -e
cd "$(dirname "$0")"
dotnet build -c Release nGEmview.Tests.vbproj
cd bin/Release/net48
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" mono xunit.console.exe nGEmview.Tests.dll -noappdomain -parallel none
