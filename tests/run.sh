#!/bin/bash
# Builds the program and its tests, then runs the tests under a virtual display, with the Polish
# number and date formats the program expects and a registry of their own.
set -eo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/ValdeLix.Tests.vbproj -nologo -v q -clp:ErrorsOnly
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export LANG=pl_PL.UTF-8 MONO_IOMAP=all HOME=$(mktemp -d)
xvfb-run -a mono "$runner" tests/bin/Debug/net48/ValdeLix.Tests.dll -noshadow -parallel none "$@" | tee "$HOME/out"
awk -F'[:,] *' '/Total:/ { print $2 - $6 - $8 " passed, " $6 " failed" }' "$HOME/out"
