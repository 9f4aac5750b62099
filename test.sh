#!/bin/bash
# Builds every part, stand-in and the tests, then runs all tests under Mono (under Xvfb, for the
# WinForms controls). Arguments go on to the xunit console runner.
set -e
cd "$(dirname "$0")"
dotnet build AimMobleApp.slnx -c Release -nologo -v q
PACKAGES=$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')
export MONO_IOMAP=all
xvfb-run -a mono "$PACKAGES/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Release/net48/Tests.dll -noshadow -appdomains denied -xml tests/bin/results.xml "$@"
