#!/usr/bin/env bash
# Builds everything and runs all tests beside the board stand-in, each program's in a runner of its own.
set -eu
cd "$(dirname "$0")"
dotnet build WBC.slnx
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
failed=0
for tests in 001_WBC/tests/bin/Debug/net48/WBC.Tests.dll 002_WBCsvc/tests/bin/Debug/net48/WBCsvc.Tests.dll; do
    stubs/with-board.sh mono "$runner" "$PWD/$tests" -parallel none -noshadow || failed=1
done
exit $failed
