#!/usr/bin/env bash
# Builds the program and the modem stand-in, starts the modem on COM3 and then the program in run/,
# the folder that holds its ports, registry and phone book, and ends the modem when the program closes.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q
dotnet build stubs/modem -nologo -v q
mkdir -p run
cd run
export MONO_REGISTRY_PATH="$PWD/registry"
# The dial-up stand-ins (rasdial, rasphone, Ping.exe) and a phone book of this folder.
export PATH="$PWD/../stubs:$PATH" RAS_PHONEBOOK="$PWD/rasphone.pbk"
[ -e rasphone.pbk ] || cp ../stubs/rasphone.pbk .
socat PTY,link=COM3,raw,echo=0 EXEC:"mono ../stubs/modem/bin/Debug/net48/ModemStandIn.exe COM3" &
modem=$!
trap 'kill $modem 2>/dev/null' EXIT
# The modem lists itself in the registry once it runs.
until ls registry/LocalMachine/system/currentcontrolset/enum/usb/*/com3/device\ parameters/values.xml >/dev/null 2>&1; do sleep 0.2; done
mono ../src/bin/Debug/net48/MyHuaweiModemTerminal.exe
