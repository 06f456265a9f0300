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
cp "$(rel explorer)" "$root/lib/explorer.exe"
# CutMedia is bundled with the runtime into a program of that name (CutMedia.exe links to it), so that
# the process check sees it from its first instant; a launcher script shows as sh until mono runs.
mkbundle --simple -o "$root/bin/CutMedia" "$(rel CutMedia)" -L /usr/lib/mono/4.5 \
  --machine-config /etc/mono/4.5/machine.config --no-config >/dev/null
ln -sf CutMedia "$root/bin/CutMedia.exe"
printf '#!/bin/sh\nexec mono "%s/lib/explorer.exe" "$@"\n' "$root" > "$root/bin/explorer.exe"
chmod +x "$root/bin/explorer.exe"
