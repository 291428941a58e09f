#!/usr/bin/env bash
# Builds the program and its tests, starts the SQL Server stand-in if it is not running, and runs
# every test under Mono (under xvfb-run when there is no display). Test names as arguments run
# only those tests.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/sqlserver.sh
dotnet build tests/RenleMex.Tests -nologo -v quiet
export ODBCSYSINI="$PWD/stubs/odbc" MONO_IOMAP=all LANG=en_US.UTF-8
tests=tests/RenleMex.Tests/bin/Debug/net48/RenleMex.Tests.exe
if [ -n "${DISPLAY:-}" ]; then mono "$tests" "$@"; else xvfb-run -a mono "$tests" "$@"; fi
