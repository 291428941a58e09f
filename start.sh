#!/usr/bin/env bash
# Starts RenleMex on this machine: the SQL Server stand-in if it is not running, then the
# program under Mono (under xvfb-run when there is no display).
set -e
cd "$(dirname "$0")"
bash stubs/sqlserver.sh
export ODBCSYSINI="$PWD/stubs/odbc" MONO_IOMAP=all LANG=en_US.UTF-8
exe=src/bin/Debug/net48/RenleMex.exe
[ -f "$exe" ] || dotnet build src/RenleMex.vbproj
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe"; else exec xvfb-run -a mono "$exe"; fi
