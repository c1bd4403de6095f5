#!/usr/bin/env bash
# Installs what is missing, builds every project, runs every test; exits non-zero on any failure.
set -euo pipefail
cd "$(dirname "$0")"

missing=()
for pair in mono-complete:mono xvfb:xvfb-run gcc:gcc espeak-ng:espeak-ng xdg-utils:xdg-open vorbis-tools:oggenc; do
  command -v "${pair#*:}" >/dev/null 2>&1 || missing+=("${pair%%:*}")
done
if [ ${#missing[@]} -gt 0 ]; then
  SUDO=$(command -v sudo || true)
  $SUDO apt-get update -qq
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -qq "${missing[@]}"
fi
export MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH"
stubs/machine-guid.sh

dotnet build stubs/GalbeRiaSystem
dotnet test 001_GalveVio/tests
dotnet build 001_GalveVio/example
dotnet build stubs/Hosts
dotnet build 002_TelreVex/tests
(cd 002_TelreVex/tests/bin/Debug/net48 &&
  xvfb-run -a mono xunit.console.exe TelreVex.Tests.dll -parallel none -noshadow)
