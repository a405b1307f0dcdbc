#!/usr/bin/env bash
# Builds everything and runs the tests under mono in Xvfb, against MariaDB on this machine.
set -euo pipefail
cd "$(dirname "$0")"
bash db/start.sh wingrid_test >/dev/null
dotnet build tests/Tests.vbproj -nologo -v q
dotnet build example/Example.vbproj -nologo -v q
export MONO_IOMAP=all
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/bin/Debug/net48/Tests.dll -parallel none
