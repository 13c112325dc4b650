#!/usr/bin/env bash
# Builds what has changed and the Kernel32 stand-in, starts the GPS receiver stand-in on the NMEA
# file named here (stubs/sample.nmea when none is), then GPSControlTest on the current DISPLAY.
set -eu
cd "$(dirname "$0")"
nmea=${1:-stubs/sample.nmea}
bash stubs/build.sh
dotnet build -v q -nologo GPSControlTest/src/GPSControlTest.vbproj
export KERNEL32_COM_DIR=$(mktemp -d)
export LD_LIBRARY_PATH=$PWD/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
bash stubs/gps-receiver.sh "$nmea" &
receiver=$!
trap 'kill $receiver; rm -rf "$KERNEL32_COM_DIR"' EXIT
mono GPSControlTest/src/bin/Debug/net48/GPSControlTest.exe
