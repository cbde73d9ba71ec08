#!/usr/bin/env bash
# Starts two stand-in sensors (127.0.0.2 and 127.0.0.3) on the pictures named, then the program;
# the sensors are stopped when the program closes.
set -e
[ $# -eq 2 ] || { echo "usage: bash start.sh PICTURE1 PICTURE2 (BMP, PNG or GIF)"; exit 2; }
pictures=("$(realpath "$1")" "$(realpath "$2")")
cd "$(dirname "$0")"
for project in stubs/Sensor RenmeDex/src; do dotnet build "$project" -nologo -v q -clp:ErrorsOnly; done
sensor=stubs/Sensor/bin/Debug/net48/SensorStandIn.exe
mono "$sensor" 127.0.0.2 Sensor-A 100001 "${pictures[0]}" & one=$!
mono "$sensor" 127.0.0.3 Sensor-B 100002 "${pictures[1]}" & two=$!
trap 'kill $one $two 2>/dev/null' EXIT
mono RenmeDex/src/bin/Debug/net48/RenmeDex.exe
