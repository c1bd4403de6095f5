#!/usr/bin/env bash
# Installs what is missing, builds every project, runs every test; exits non-zero on any failure.
set -euo pipefail
cd "$(dirname "$0")"

SUDO=$(command -v sudo || true)
missing=()
for pair in mono-complete:mono xvfb:xvfb-run gcc:gcc espeak-ng:espeak-ng xdg-utils:xdg-open vorbis-tools:oggenc; do
  command -v "${pair#*:}" >/dev/null 2>&1 || missing+=("${pair%%:*}")
done
if [ ${#missing[@]} -gt 0 ]; then
  $SUDO apt-get update -qq
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -qq "${missing[@]}"
fi
# Mono's net.tcp listener looks its address up by name: the GalveVio tests' extra stand-ins
# listen on 127.0.0.2 and 127.0.0.3.
grep -q "^127.0.0.2 " /etc/hosts || printf '127.0.0.2 galberia-2\n127.0.0.3 galberia-3\n' | $SUDO tee -a /etc/hosts >/dev/null
export MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH"
stubs/machine-guid.sh

dotnet build stubs/GalbeRiaSystem
dotnet test GalveVio/tests
dotnet build GalveVio/example
dotnet build stubs/Hosts
dotnet build TelreVex/tests
# Each test class runs in its own process: the classes share one started program, and what one
# flight leaves behind (a descent flag, a connected simulator) must not steer another's.
cd TelreVex/tests/bin/Debug/net48
failed=0
for class in $(ls ../../../*Tests.vb | xargs -n1 basename | sed 's/\.vb$//'); do
  # Mono can hang at exit after the results are printed, so the printed summary decides, and a
  # run that got no display is tried once more.
  for try in 1 2; do
    timeout 300 xvfb-run -a mono xunit.console.exe TelreVex.Tests.dll -parallel none -noshadow -noappdomain -class "TelreVex.Tests.$class" 2>&1 | tee "$class.log" || true
    grep -q "Total: " "$class.log" && break
  done
  grep -q "Errors: 0, Failed: 0" "$class.log" || failed=1
done
exit $failed
