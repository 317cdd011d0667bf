#!/usr/bin/env bash
# Builds everything (library, native and charger stand-ins, tests, example) and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build TorvaNo.slnx
dotnet test TorvaNo.slnx --no-build
