#!/usr/bin/env bash
# Builds the three parts, the stand-ins in stubs/, the example and the tests, then runs the tests
# under Mono: an X display from xvfb-run, backslash paths mapped by MONO_IOMAP=all.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build TOCR.sln
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')
cd tests/bin/Debug/net48
MONO_IOMAP=all xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" Tests.dll -noappdomain -parallel none
