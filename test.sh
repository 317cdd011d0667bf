#!/usr/bin/env bash
# Builds everything (library, stand-ins, tests, example) and runs the tests. The driver installer
# test needs an X display (Xvfb is started when there is none) and the COM port test the pty shim.
set -euo pipefail
cd "$(dirname "$0")"
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a "$0" "$@"; fi
dotnet build TorvaNo.slnx
LD_PRELOAD="$PWD/src/obj/native/libptyshim.so" dotnet test TorvaNo.slnx --no-build
