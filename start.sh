#!/usr/bin/env bash
# Builds Paracon 3 and the stand-ins of stubs/, starts the stand-in driver server and the stand-in
# FE3 controller (this script's arguments go to the controller, e.g. az=1346 zones=8 address=1),
# then the program on $DISPLAY. Needs root for the controller's port link /dev/ttyUSB0.
set -e
cd "$(dirname "$0")"
for p in src/Paracon3.vbproj stubs/FE3Controller/FE3Controller.vbproj stubs/DriverServer/DriverServer.vbproj; do
    dotnet build -nologo -v q "$p" -o build/$(basename "$p" .vbproj)
done
gcc -shared -fPIC -o build/ptyserial.so stubs/ptyserial.c -ldl
ini=build/Paracon3/Paracon3.ini
grep -q '^\[DRIVER\]' "$ini" 2>/dev/null || printf '[DRIVER]\nURL=http://127.0.0.1:8642/driver/\n' >> "$ini"
mono build/DriverServer/DriverServer.exe port=8642 & server=$!
mono build/FE3Controller/FE3Controller.exe "$@" & controller=$!
port=$(printf '%s\n' port=/dev/ttyUSB0 "$@" | sed -n 's/^port=//p' | tail -n 1)
trap 'kill $server $controller; rm -f "$port"' EXIT
sleep 1
MONO_IOMAP=all LD_PRELOAD="$PWD/build/ptyserial.so" mono build/Paracon3/Paracon3.exe
