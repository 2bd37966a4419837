#!/usr/bin/env bash
# The README's start command: builds the solution, starts the SQL Server stand-in (127.0.0.1:14330, as
# lorvavex.sys says; the database $SINF_DB is created with the program's schema on first use), then Sinf under
# Mono on $DISPLAY from its output folder (with the SMTP sink on 127.0.0.1:2525 keeping mail beside the database), which holds lorvavex.sys. Arguments go to Sinf: [user password [OPTION params…]].
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Sinf.sln -nologo -v q || exit 1
db=${SINF_DB:-$HOME/.sinf/sinf.db}
mkdir -p "$(dirname "$db")"
init=()
[ -f "$db" ] || init=(--init framework/LORVAVEX.PROCNASA/Schema.sql --init framework/LORVAVEX.MINETRA.CoreFoundation/Schema.sql)
dotnet stubs/SqlServer/bin/Debug/SqlServer.dll --port 14330 --db "$db" "${init[@]}" &
server=$!
mono stubs/Smtp/bin/Debug/SmtpSink.exe 2525 "$(dirname "$db")/mail" &
smtp=$!
trap 'kill $server $smtp 2>/dev/null' EXIT
for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
cd LORVAVEX.MINETRA.Sinf/src/bin/Debug && mono Sinf.exe "$@"
