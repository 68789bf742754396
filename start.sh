#!/bin/bash
# Starts the stand-in scale on ./COM1 and the program: ./start.sh [WEIGHT] [PROTOCOL]
set -e
cd "$(dirname "$0")"
dotnet build src/ScaleForm.vbproj
gcc -shared -fPIC -o stubs/ptylines.so stubs/ptylines.c -ldl
python3 stubs/scale.py COM1 "${2:-CAS}" "${1:-12.5}" &
trap "kill $!" EXIT
LD_PRELOAD="$PWD/stubs/ptylines.so" mono src/bin/Debug/net48/ScaleForm.exe
