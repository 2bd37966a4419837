#!/usr/bin/env bash
# The README's test command: builds the solution and runs every test project under Mono on a virtual display.
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x1024x24 -ac -nolisten tcp >/dev/null 2>&1 &
  xvfb=$!
  trap 'kill $xvfb 2>/dev/null' EXIT
  export DISPLAY=:97
fi
dotnet build Sinf.sln -nologo -v q || exit 1
dotnet test Sinf.sln --no-build -nologo
