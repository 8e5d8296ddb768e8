#!/bin/sh
# Builds everything and runs the tests under a virtual display.
set -e
cd "$(dirname "$0")"
dotnet build tests/SendMailX.Tests/SendMailX.Tests.vbproj
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/SendMailX.Tests/bin/Debug/net48/SendMailX.Tests.dll -noappdomain -parallel none "$@"
