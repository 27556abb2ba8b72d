#!/usr/bin/env bash
# Builds every project of Dorveren.sln and runs the tests under Mono (see the README).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Dorveren.sln -c Release -nologo -v q -clp:ErrorsOnly
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
xvfb-run -a mono "$runner" tests/bin/Release/net48/Dorveren.Tests.dll -noshadow -parallel none "$@"
