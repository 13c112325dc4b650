#!/usr/bin/env bash
# Builds the Kernel32 stand-in as stubs/bin/libKernel32.so.
set -eu
cd "$(dirname "$0")"
mkdir -p bin
gcc -shared -fPIC -O2 -o bin/libKernel32.so Kernel32.c
