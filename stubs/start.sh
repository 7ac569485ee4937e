#!/bin/bash
# Starts GarviVex under Mono with the stand-ins from stubs/: one board stand-in of each kind
# (BoardStandIn) on COM11 to COM14, the IF adapter (COM11) listed last, one foreign device on
# COM15 (a board stand-in listed under another hardware id), the SetupAPI stand-in's port list,
# the native stand-in preloaded, and the firmware server stand-in (Python's static file server on
# stubs/firmware) on 127.0.0.1:8765, which the program's config in run/app names as its
# FirmwareServer.
set -e
cd "$(dirname "$0")/.."
ROOT=$PWD
mkdir -p stubs/bin run
gcc -shared -fPIC -o stubs/bin/libsetupapi.so stubs/setupapi.c -ldl
dotnet build stubs/BoardStandIn/BoardStandIn.vbproj -v q -nologo > /dev/null
mkdir -p run/app && cp -r src/bin/Debug/net48/. run/app/
sed -i 's#key="FirmwareServer" value="[^"]*"#key="FirmwareServer" value="http://127.0.0.1:8765"#' run/app/GarviVex.exe.config
BOARD="mono $ROOT/stubs/BoardStandIn/bin/Debug/net48/BoardStandIn.exe"
BOARD_ID='USB\VID_0483&PID_5740\0001'
cd run
$BOARD if COM11 IfAdapter 20260101 & $BOARD relay COM12 Relays 20260101 &
$BOARD switch COM13 Switch 20260101 & $BOARD comm COM14 MissionComm 20260101 &
$BOARD comm COM15 Foreign 20260101 &
python3 -m http.server 8765 --bind 127.0.0.1 --directory "$ROOT/stubs/firmware" 2> http.log &
trap 'kill $(jobs -p) 2>/dev/null' EXIT
printf 'USB Serial Device (COM%s)\t%s\n' 12 "$BOARD_ID" 13 "$BOARD_ID" 14 "$BOARD_ID" 11 "$BOARD_ID" > ports.txt
printf 'USB-SERIAL CH340 (COM15)\tUSB\\VID_1A86&PID_7523\\0002\n' >> ports.txt
sleep 2
# Mono's thread pool starts with one thread per core; a panel's firmware check would hold them so
# long that the ports' 4 ms ticks wait and the next panel's config query times out (an IF adapter
# listed after another board would lose its 50 MHz indicator). More threads per core end that.
MONO_THREADS_PER_CPU=8 SETUPAPI_PORTS_FILE=$ROOT/run/ports.txt LD_LIBRARY_PATH=$ROOT/stubs/bin LD_PRELOAD=$ROOT/stubs/bin/libsetupapi.so \
    MONO_IOMAP=all mono "$ROOT/run/app/GarviVex.exe"
