#!/bin/bash
# Builds the program, the stand-in library and the tests, then runs every test under Xvfb.
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -o stubs/ptylines.so stubs/ptylines.c -ldl
LD_PRELOAD="$PWD/stubs/ptylines.so" xvfb-run -a dotnet test tests
