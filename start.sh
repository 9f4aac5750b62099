#!/bin/bash
# Starts the program as on the handheld: puts its settings file in place, starts the stand-ins it
# talks to on 127.0.0.1, and runs it under Mono (under Xvfb when there is no display). Each line
# typed on standard input is one barcode scan.
set -e
cd "$(dirname "$0")"
dotnet build AimMobleApp.slnx -c Release -nologo -v q
export MONO_IOMAP=all
mkdir -p /Application/AimMobleApp
cp stubs/AimMobleApp.config /Application/AimMobleApp/AimMobleApp.config
cd 003_AimMobleApp/src/bin/Release/net48
if [ -n "$DISPLAY" ]; then
    mono AimMobleApp.exe
else
    xvfb-run -a mono AimMobleApp.exe
fi
