#!/usr/bin/env bash
# Stand-in for the serial cable to a KSQ unit: a virtual null-modem cable from socat. The program's
# end ($KSQ_PORT) is listed by Mono's SerialPort.GetPortNames, the unit's end is $KSQ_UNIT.
# MONO_CONFIG points at a copy of /etc/mono/config that lets SerialPort.Open work on a pseudo-terminal
# (a pty has no modem lines, so set_signal is mapped to isatty).
# Usage: stubs/cable.sh COMMAND... runs COMMAND with the cable up, then takes it down.
set -e
export KSQ_PORT=${KSQ_PORT:-/dev/ttyUSB_KSQ} KSQ_UNIT=${KSQ_UNIT:-/tmp/ksq-unit-end}
export MONO_CONFIG=$(mktemp)
sed '/dllmap dll="MonoPosixHelper"/i <dllmap dll="MonoPosixHelper"><dllentry dll="libc.so.6" name="set_signal" target="isatty"/></dllmap>' /etc/mono/config > "$MONO_CONFIG"
socat pty,raw,echo=0,link="$KSQ_PORT" pty,raw,echo=0,link="$KSQ_UNIT" & socat=$!
trap 'kill $socat; rm -f "$MONO_CONFIG"' EXIT
while [ ! -e "$KSQ_PORT" ] || [ ! -e "$KSQ_UNIT" ]; do sleep 0.1; done
"$@"
