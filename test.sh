#!/usr/bin/env bash
# Builds everything (library, native and charger stand-ins, tests, example) and runs the tests.
# The COM port test needs the pty shim preloaded (see README, stand-ins).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build TorvaNo.slnx
LD_PRELOAD="$PWD/src/obj/native/libptyshim.so" dotnet test TorvaNo.slnx --no-build
