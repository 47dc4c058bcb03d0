#!/usr/bin/env bash
# Builds SurfaceLab and starts it with Mono from its output folder, with the stand-ins for the
# Windows programs on PATH and the stand-in download server on 127.0.0.1 as the web proxy.
set -euo pipefail
top="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$top/SurfaceLab.slnx" -v quiet -nologo
port="${DOWNLOADS_PORT:-8765}"
mono "$top/stubs/downloads/bin/Debug/downloads.exe" "$port" &
trap 'kill $! 2>/dev/null' EXIT
export http_proxy="http://127.0.0.1:$port"
export MONO_IOMAP=all
export PATH="$top/stubs/bin:$PATH"
cd "$top/src/bin/Debug"
mono SurfaceLab.exe "$@"
