#!/usr/bin/env bash
# Starts the GalbeRia system stand-in on 127.0.0.1:8082, seeded from stubs/GalbeRiaSystem, and
# runs the GalveVio example against it: run.sh [DATAREF] [VALUE] [STATION]
set -e
root="$(cd "$(dirname "$0")/../.." && pwd)"
stub="$root/stubs/GalbeRiaSystem"
command -v mono >/dev/null || { apt-get update -qq && apt-get install -y -qq mono-complete; }
dotnet build "$stub" -c Release -v q -nologo
dotnet build "$root/GalveVio/example" -c Release -v q -nologo
mono "$stub/bin/Release/net48/GalbeRiaSystem.exe" --datarefs "$stub/datarefs.txt" --metars "$stub/metars.txt" --failures "$stub/failures.txt" &
server=$!
trap 'kill $server' EXIT
for _ in $(seq 150); do (exec 3<>/dev/tcp/127.0.0.1/8082) 2>/dev/null && break; sleep 0.2; done
dotnet "$root/GalveVio/example/bin/Release/net10.0/GalveVio.Example.dll" 127.0.0.1 "$@"
