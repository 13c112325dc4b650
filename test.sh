#!/usr/bin/env bash
# Builds both parts and the tests, then runs the tests (WinForms under Mono needs a display).
set -eu
cd "$(dirname "$0")"
xvfb-run -a dotnet test GPSControl.slnx
