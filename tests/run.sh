#!/usr/bin/env bash
# The README's test command: builds the solution, starts the SQL Server stand-in on a fresh database with the
# program's schema (127.0.0.1:14330, as lorvavex.sys says), and runs the test projects one after another under Mono on a
# virtual display.
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x1024x24 -ac -nolisten tcp >/dev/null 2>&1 &
  pids+=($!)
  export DISPLAY=:97
fi
dotnet build Sinf.sln -nologo -v q || exit 1
if (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then echo "127.0.0.1:14330 is in use: stop what listens there first" >&2; exit 1; fi
db=$(mktemp -d)/sinf.db
dotnet stubs/SqlServer/bin/Debug/SqlServer.dll --port 14330 --db "$db" \
  --init framework/LORVAVEX.PROCNASA/Schema.sql --init framework/LORVAVEX.MINETRA.CoreFoundation/Schema.sql &
pids+=($!)
for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
# One test project at a time: they share the database. The tests get a home of their own, so that the state Mono keeps
# there for the user (~/.mono/mwf_config: the file dialogs' last folder, which may be a virtual one) doesn't reach them.
rc=0
home=$(mktemp -d)
for p in tests/*/*.vbproj tests/*/*.csproj; do HOME=$home dotnet test "$p" --no-build -nologo || rc=1; done
exit $rc
