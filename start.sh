#!/bin/bash
# Starts the program against the stand-in instruments: builds the program and the stand-ins
# (stubs/ftd2xx, stubs/instrument), starts the stand-in instrument in the background, and runs
# the program under Mono with the driver stand-in pointed at it.
set -e
cd "$(dirname "$0")"
make -s -C stubs/ftd2xx
dotnet build Obtaza.Demo/Obtaza.Demo.csproj -o build/program -nologo -v q
dotnet build stubs/instrument/Instrument.csproj -o build/instrument -nologo -v q
cp stubs/ftd2xx/libFTD2XX.DLL.so build/program/
coproc INSTRUMENT { OBTAZA_INSTRUMENT_PORT=0 exec dotnet build/instrument/Instrument.dll; }
trap 'kill $INSTRUMENT_PID 2>/dev/null' EXIT
read -r line <&"${INSTRUMENT[0]}"
export OBTAZA_INSTRUMENT_PORT=${line##*:} MONO_IOMAP=all FONTCONFIG_FILE=$PWD/Obtaza.Demo/fonts.conf
mono build/program/Obtaza.Demo.exe
