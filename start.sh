#!/bin/bash
# Starts the program as on the handheld: puts its settings file in place, starts the stand-ins it
# talks to on 127.0.0.1 (the GalaxyTRACK host and the RFID reader), and runs it under Mono (under
# Xvfb when there is no display). Each line typed on standard input is one barcode scan.
# The host's database, its log and the reader's TAGFILE live in run/ (made from the samples on the
# first start); TAGFILE=... and HOSTDB=... point elsewhere.
set -e
cd "$(dirname "$0")"
dotnet build AimMobleApp.slnx -c Release -nologo -v q
export MONO_IOMAP=all
mkdir -p run /Application/AimMobleApp
cp stubs/AimMobleApp.config /Application/AimMobleApp/AimMobleApp.config
TAGFILE=${TAGFILE:-run/tags.txt}
HOSTDB=${HOSTDB:-run/AIM_GalaxyTRACK.db}
[ -f "$TAGFILE" ] || cp stubs/LLRPReader/tags.txt "$TAGFILE"
mono stubs/GalaxyTRACKHost/bin/Release/net48/GalaxyTRACKHost.exe "$HOSTDB" --log run/host.log &
HOST=$!
mono stubs/LLRPReader/bin/Release/net48/LLRPReader.exe "$TAGFILE" &
READER=$!
trap 'kill $HOST $READER 2>/dev/null' EXIT
cd 003_AimMobleApp/src/bin/Release/net48
if [ -n "$DISPLAY" ]; then
    mono AimMobleApp.exe
else
    xvfb-run -a mono AimMobleApp.exe
fi
