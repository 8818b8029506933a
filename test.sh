#!/usr/bin/env bash
# Builds everything, starts the site as start.sh does, and runs the page's tests.
set -e
cd "$(dirname "$0")"
./start.sh
dotnet build tests/ImportAD.Tests.vbproj -nologo -v q
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/ImportAD.Tests.dll -parallel none
