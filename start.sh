#!/usr/bin/env bash
# Builds what has changed, then starts GPSControlTest on the current DISPLAY.
set -eu
cd "$(dirname "$0")"
dotnet build -v q -nologo 002_GPSControlTest/src/GPSControlTest.vbproj
exec mono 002_GPSControlTest/src/bin/Debug/net48/GPSControlTest.exe
