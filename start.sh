#!/usr/bin/env bash
# Starts the cloud stand-in on 127.0.0.1 (Firebase on 9400, the Core on 9401) and the program,
# under Mono, on the current display; the stand-in stops when the program ends.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build EvacCloudConnect.sln > /dev/null
dotnet stubs/CloudStandIn/bin/Debug/net10.0/CloudStandIn.dll --firebase-port 9400 --core-port 9401 &
standin=$!
trap 'kill $standin 2>/dev/null' EXIT
cd 001_MELDAREL/src/bin/Debug/net48
mono EvacCloudConnect.exe
