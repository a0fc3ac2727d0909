#!/usr/bin/env bash
# Builds DalleVo and its tests, then runs the tests with Mono under Xvfb.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/DalleVo.Tests -nologo -v q
cd tests/DalleVo.Tests/bin/Debug/net48
MONO_IOMAP=all xvfb-run -a mono xunit.console.exe DalleVo.Tests.dll
