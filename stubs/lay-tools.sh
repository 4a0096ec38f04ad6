#!/bin/bash
# Lays the Linux stand-ins for the program's Windows tools into DIR/tools/:
#   tools/ffmpeg.exe, tools/mencoder.exe, tools/mp4box.exe  (scripts, run bit set)
#   tools/MediaInfo.so  (built here from stubs/mediainfo/MediaInfo.c; stands in
#                        for tools\MediaInfo.DLL through a Mono dllmap)
# Needs gcc, and at run time Debian's ffmpeg (with ffprobe) and libmediainfo0v5.
# Usage: lay-tools.sh DIR      (DIR is the program folder, beside MP4TE's .exe)
set -euo pipefail

if [ $# -ne 1 ]; then
    echo "usage: $0 DIR" >&2
    exit 2
fi
here=$(cd "$(dirname "$0")" && pwd)
tools=$1/tools
mkdir -p "$tools"

gcc -shared -fPIC -O2 -o "$tools/MediaInfo.so" "$here/mediainfo/MediaInfo.c" -ldl
for t in ffmpeg mencoder mp4box; do
    install -m 755 "$here/$t.exe" "$tools/$t.exe"
done
install -m 644 "$here/monopath.sh" "$tools/monopath.sh"
echo "laid stand-ins in $tools"
