#!/bin/sh
# Usage: layout.sh <runroot> <mediajoin_bin_dir> - lays out a run folder from the built program and stubs.
set -e
[ $# -eq 2 ] || { echo "usage: $0 <runroot> <mediajoin_bin_dir>" >&2; exit 2; }
stubs=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$1" && root=$(cd "$1" && pwd)
rel() { echo "$stubs/$1/bin/Release/net48/$1.exe"; }
mkdir -p "$root/app" "$root/Windows/System32" "$root/work/c:" "$root/tmp" "$root/bin" "$root/lib"
cp -r "$2"/. "$root/app/"
cp "$(rel GetMediaTime)" "$stubs/MediaInfoT.dll" "$root/app/"
cp "$(rel CutMedia)" "$root/Windows/System32/CutMedia.exe"
cp "$(rel CutMedia)" "$root/lib/CutMedia"
cp "$(rel CutMedia)" "$root/lib/CutMedia.exe"
cp "$(rel explorer)" "$root/lib/explorer.exe"
for n in CutMedia CutMedia.exe explorer.exe; do
  printf '#!/bin/sh\n# Launcher: the managed program runs under its own file name so GetProcessesByName sees it.\nexec mono "%s/lib/%s" "$@"\n' "$root" "$n" > "$root/bin/$n"
  chmod +x "$root/bin/$n"
done
