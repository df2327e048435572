#!/bin/bash
# Builds the library, the stand-in of the unit and the tests, then runs the tests under Xvfb.
set -e
cd "$(dirname "$0")/.."
dotnet build stubs/Device -v q -nologo
dotnet build tests -v q -nologo
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
xvfb-run -a mono --debug "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll "$@"
