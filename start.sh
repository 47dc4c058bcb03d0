#!/usr/bin/env bash
# Builds SurfaceLab and starts it with Mono from its output folder, with the stand-ins for the
# Windows programs on PATH.
set -euo pipefail
top="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$top/SurfaceLab.slnx" -v quiet -nologo
export MONO_IOMAP=all
export PATH="$top/stubs/bin:$PATH"
cd "$top/src/bin/Debug"
exec mono SurfaceLab.exe "$@"
