#!/bin/sh
# Start command: builds MediaJoin and the stubs, lays out run/ and starts MediaJoin from run/work under Mono.
set -e
repo=$(cd "$(dirname "$0")/.." && pwd)
dotnet build -nologo -v q "$repo/src/MediaJoin.vbproj"
"$repo/stubs/build.sh"
"$repo/stubs/layout.sh" "$repo/run" "$repo/src/bin/Debug/net48"
cd "$repo/run/work"
export MONO_IOMAP=all windir='..\Windows' PATH="$repo/run/bin:$PATH"
if [ -z "$DISPLAY" ]; then exec xvfb-run -a mono ../app/MediaJoin.exe "$@"; fi
exec mono ../app/MediaJoin.exe "$@"
