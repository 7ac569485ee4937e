#!/bin/bash
# Starts GarviVex under Mono with the stand-ins from stubs/: the SetupAPI stand-in (libsetupapi.so)
# lists the ports written to the port list below.
set -e
cd "$(dirname "$0")/.."
ROOT=$PWD
mkdir -p stubs/bin run
gcc -shared -fPIC -o stubs/bin/libsetupapi.so stubs/setupapi.c -ldl
dotnet build src/GarviVex.vbproj -v q -nologo > /dev/null
: > run/ports.txt
cd run
SETUPAPI_PORTS_FILE=$ROOT/run/ports.txt LD_LIBRARY_PATH=$ROOT/stubs/bin MONO_IOMAP=all mono "$ROOT/src/bin/Debug/net48/GarviVex.exe"
