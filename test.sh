#!/usr/bin/env bash
# Builds the Kernel32 stand-in, both parts and the tests, then runs the tests (WinForms under
# Mono needs a display).
set -eu
cd "$(dirname "$0")"
bash stubs/build.sh
export LD_LIBRARY_PATH=$PWD/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
xvfb-run -a dotnet test GPSControl.slnx
