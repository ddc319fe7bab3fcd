#!/usr/bin/env bash
# Stand-in for the RECLAIM update host, which can't be reached here. It lays out a folder holding
# updates/manifest.json and the files it lists: the stand-in game RECLAIM.exe (stubs/game), a copy
# of it as ReclaimUpdater.exe and a data pack RECLAIM.pck of random bytes. Each file's size and
# SHA-256 are computed from the file itself. Python's http.server then serves the folder on
# 127.0.0.1 at the given port.
# Use: bash stubs/update-host.sh <port> [folder] [version]
set -eu
port=${1:?usage: update-host.sh <port> [folder] [version]}
root=${2:-$(mktemp -d)}
version=${3:-1.0.0}
here=$(cd "$(dirname "$0")" && pwd)
up="$root/updates"
build=$(mktemp -d)
mkdir -p "$up"
dotnet build "$here/game/RECLAIM.vbproj" -o "$build" -nologo -v q >&2
cp "$build/RECLAIM.exe" "$up/RECLAIM.exe"
cp "$build/RECLAIM.exe" "$up/ReclaimUpdater.exe"
[ -f "$up/RECLAIM.pck" ] || head -c 8388608 /dev/urandom > "$up/RECLAIM.pck"
{
    printf '{\n  "version": "%s",\n  "files": [' "$version"
    sep=
    for name in RECLAIM.exe RECLAIM.pck ReclaimUpdater.exe; do
        sum=$(sha256sum "$up/$name" | cut -d' ' -f1)
        printf '%s\n    {"name": "%s", "sha256": "%s", "size": %s, "url": "%s"}' \
            "$sep" "$name" "$sum" "$(stat -c %s "$up/$name")" "$name"
        sep=,
    done
    printf '\n  ]\n}\n'
} > "$up/manifest.json"
echo "Update host: http://127.0.0.1:$port serving $root" >&2
exec python3 -m http.server "$port" --bind 127.0.0.1 --directory "$root"
