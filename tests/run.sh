#!/usr/bin/env bash
# Builds the program and the stand-ins, and runs the tests under Mono with an X display.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all windir='..\Windows'
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a -s "-screen 0 1280x1024x24" "$0" "$@"; fi
dotnet build src/MediaJoin.vbproj
dotnet test tests/MediaJoin.Tests.vbproj "$@"
