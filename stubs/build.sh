#!/bin/sh
# Builds the three stand-in programs (output: stubs/<name>/bin/Release/net48/<name>.exe).
set -e
cd "$(dirname "$0")"
for p in GetMediaTime CutMedia explorer; do
  dotnet build -nologo -v q -c Release "$p/$p.vbproj"
done
