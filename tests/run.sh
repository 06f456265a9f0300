#!/usr/bin/env bash
# Builds the program, the tests and the stand-ins, lays them out as stubs/run.sh does (the tests'
# folder as the program folder) and runs the tests from its work folder under Mono with an X display.
set -euo pipefail
repo=$(cd "$(dirname "$0")/.." && pwd)
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a -s "-screen 0 1280x1024x24" "$0" "$@"; fi
dotnet build -nologo -v q "$repo/src/MediaJoin.vbproj"
dotnet build -nologo -v q "$repo/tests/MediaJoin.Tests.vbproj"
"$repo/stubs/build.sh"
"$repo/stubs/layout.sh" "$repo/tests/bin/run" "$repo/tests/bin/Debug/net48"
# The test host runs in the program folder, which is one level under the run folder as work/ is.
mkdir -p "$repo/tests/bin/run/app/c:"
cd "$repo/tests/bin/run/app"
export MONO_IOMAP=all windir='..\Windows' PATH="$repo/tests/bin/run/bin:$PATH"
dotnet test MediaJoin.Tests.dll "$@"
