#!/bin/bash
# Builds the simulated instrument (stand-in for the thermometer) and the pty modem-line shim,
# then starts the instrument on a socat pty pair and on a TCP port.
#
#   stubs/CyclopsSimulator/start.sh --build   build only: bin/libptyshim.so and the simulator
#                                              (what the tests need; they start the simulator themselves)
#   stubs/CyclopsSimulator/start.sh [N] [PORT] build, then run until stopped: serial on /dev/ttyUSB<N>
#                                              (default 40), TCP on 127.0.0.1:<PORT> (default 5005)
#
# A program that opens the serial port under Mono needs LD_PRELOAD=<this folder>/bin/libptyshim.so;
# the Bluetooth stand-in finds the instrument through CYCLOPS_BT_DEVICES. Both lines are printed.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
mkdir -p "$here/bin"
gcc -shared -fPIC -O2 -o "$here/bin/libptyshim.so" "$here/ptyshim.c" -ldl
dotnet build "$here/CyclopsSimulator.csproj" -nologo -v q -o "$here/bin/run" >/dev/null
[ "${1:-}" = "--build" ] && exit 0

n="${1:-40}"
port="${2:-5005}"
tty="/dev/ttyUSB$n"
simend="$(mktemp -u /tmp/cyclops-sim-pty.XXXXXX)"
socat "PTY,link=$tty,raw,echo=0" "PTY,link=$simend,raw,echo=0" &
socat_pid=$!
trap 'kill $socat_pid 2>/dev/null || true' EXIT
for _ in $(seq 50); do [ -e "$tty" ] && [ -e "$simend" ] && break; sleep 0.1; done
echo "export LD_PRELOAD=$here/bin/libptyshim.so"
echo "export CYCLOPS_BT_DEVICES=CyclopsSim=127.0.0.1:$port"
echo "serial: $tty"
# The simulator runs while its stdin is open.
tail -f /dev/null | mono "$here/bin/run/CyclopsSimulator.exe" --tcp "$port" --pty "$simend"
