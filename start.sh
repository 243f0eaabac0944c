#!/usr/bin/env bash
# Starts the example window with the stand-in KSQ unit on the virtual cable (stubs/). The unit
# writes what it receives to ksq-unit.bin in this folder.
set -e
cd "$(dirname "$0")"
dotnet build example -v q -nologo && dotnet build stubs -v q -nologo
bash stubs/cable.sh bash -c 'mono stubs/bin/Debug/net48/KSQUnit.exe "$KSQ_UNIT" "$PWD/ksq-unit.bin" & trap "kill $!" EXIT
mono example/bin/Debug/net48/KSQUpdaterExample.exe'
