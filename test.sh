#!/usr/bin/env bash
# Builds src, stubs and tests and runs all the tests under Mono and Xvfb; xvfb-run stops Xvfb, and
# the tests stop the stand-ins they start.
set -e
cd "$(dirname "$0")"
bash scripts/deps.sh
export MONO_IOMAP=all
xvfb-run -a dotnet test tests/GpsPositions2Rides.Tests.vbproj "$@"
