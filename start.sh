#!/usr/bin/env bash
# Builds what is missing, starts the stand-in servers of stubs/ and runs TelreVex from run/,
# whose appsettings.json points every outside service at the stand-ins on 127.0.0.1.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH"
stubs/machine-guid.sh
out=TelreVex/src/bin/Debug/net48
[ -f $out/TelreVex.exe ] || dotnet build TelreVex/src
[ -f stubs/Hosts/bin/Debug/net48/Hosts.exe ] || dotnet build stubs/Hosts
[ -f stubs/GalbeRiaSystem/bin/Debug/net48/GalbeRiaSystem.exe ] || dotnet build stubs/GalbeRiaSystem

# The run folder keeps the settings a user saved; the program files are refreshed.
mkdir -p run
tar -C $out --exclude=appsettings.json -cf - . | tar -C run -xf -
ln -sfn Data run/data   # the program also reads data\airlines.dat in lower case
[ -f run/appsettings.json ] || python3 -c 'import json,sys; s=json.load(open(sys.argv[1])); s.update(json.load(open(sys.argv[2]))); json.dump(s, open(sys.argv[3], "w"), indent=2)' \
  $out/appsettings.json stubs/run-settings.json run/appsettings.json

mono stubs/Hosts/bin/Debug/net48/Hosts.exe stubs/Hosts/data > run/hosts.log 2>&1 &
hosts=$!
(cd stubs/GalbeRiaSystem && mono bin/Debug/net48/GalbeRiaSystem.exe --datarefs datarefs.txt --metars metars.txt --failures failures.txt) > run/galberia.log 2>&1 &
galberia=$!
trap 'kill $hosts $galberia 2>/dev/null || true' EXIT

cd run
if [ -z "${DISPLAY:-}" ]; then xvfb-run -a mono TelreVex.exe "$@"; else mono TelreVex.exe "$@"; fi
