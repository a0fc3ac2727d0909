#!/usr/bin/env bash
# Starts DalleVo on Linux with its stand-ins: a socat pty pair, the motor stand-in (motors 1, 2
# and 3) on one end, and DalleVo with the pty shim on the other. Everything started here ends when
# DalleVo closes. On Windows, run DalleVo.exe as it is.
set -e
cd "$(dirname "$0")"
for p in src stubs/MotorStandIn stubs/SlotsStandIn; do dotnet build "$p" -nologo -v q > /dev/null; done
gcc -shared -fPIC -o stubs/ptyserial.so stubs/ptyserial.c -ldl
PORT=/tmp/dallevo_port MOTORS=/tmp/dallevo_motors LOG=/tmp/dallevo_motors.log
rm -f $PORT $MOTORS
socat pty,raw,echo=0,link=$PORT pty,raw,echo=0,link=$MOTORS & SOCAT=$!
trap 'kill $STANDIN $SOCAT 2> /dev/null' EXIT
for i in $(seq 50); do [ -e $PORT ] && [ -e $MOTORS ] && break; sleep 0.1; done
mono stubs/MotorStandIn/bin/Debug/net48/MotorStandIn.exe $MOTORS 1 2 3 > $LOG 2>&1 & STANDIN=$!
echo "Type $PORT into DalleVo's port box. The motor stand-in writes its log to $LOG"
echo "Slots: mono stubs/SlotsStandIn/bin/Debug/net48/SlotsStandIn.exe get N | set N VALUE | gettext N | settext N TEXT"
X=; [ -z "${DISPLAY:-}" ] && X="xvfb-run -a"
$X env LD_PRELOAD="$PWD/stubs/ptyserial.so" MONO_IOMAP=all mono src/bin/Debug/net48/DalleVo.exe
