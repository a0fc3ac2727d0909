#!/usr/bin/env bash
# Builds DalleVo, the slots stand-in and the tests, makes the pty shim, starts a socat pty pair
# (the tests play the motor on its far end), and runs the tests with Mono under Xvfb.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/DalleVo.Tests -nologo -v q
dotnet build stubs/SlotsStandIn -nologo -v q
gcc -shared -fPIC -o stubs/ptyserial.so stubs/ptyserial.c -ldl
rm -f /tmp/dallevo_test_A /tmp/dallevo_test_B
socat pty,raw,echo=0,link=/tmp/dallevo_test_A pty,raw,echo=0,link=/tmp/dallevo_test_B & SOCAT=$!
trap 'kill $SOCAT' EXIT
for i in $(seq 50); do [ -e /tmp/dallevo_test_A ] && [ -e /tmp/dallevo_test_B ] && break; sleep 0.1; done
cd tests/DalleVo.Tests/bin/Debug/net48
timeout 900 xvfb-run -a env LD_PRELOAD="$OLDPWD/stubs/ptyserial.so" MONO_IOMAP=all mono xunit.console.exe DalleVo.Tests.dll
