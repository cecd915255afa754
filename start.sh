#!/usr/bin/env bash
# Starts the program with the stand-ins on 127.0.0.1:8765; the arguments go to the program
# (CONFIG=, SOURCE=, RESULT=, MSG=). Builds when needed and stops the stand-ins at the end.
set -e
root=$(cd "$(dirname "$0")" && pwd)
bash "$root/scripts/deps.sh"
for proj in src/GpsPositions2Rides.vbproj stubs/StandIns.vbproj; do
  out=$(dotnet build -nologo -v q "$root/$proj" 2>&1) || { echo "$out"; exit 1; }
done
log=$(mktemp)
mono "$root/stubs/bin/Debug/net48/StandIns.exe" 8765 >"$log" 2>&1 &
stand=$!
trap 'kill $stand 2>/dev/null; rm -f "$log"' EXIT
for i in $(seq 100); do grep -q listening "$log" && break; sleep 0.1; done
run=""; [ -n "$DISPLAY" ] || run="xvfb-run -a"
export MONO_IOMAP=all
set +e
$run mono "$root/src/bin/Debug/net48/GpsPositions2Rides.exe" "$@"
rc=$?
echo "exit code $rc"
exit $rc
