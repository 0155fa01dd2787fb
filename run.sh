#!/usr/bin/env bash
# Starts the program: builds if needed, starts PostgreSQL and the SQL Server stand-in (which
# applies database/Erp.sql to an empty database), then runs Erp.exe under Mono.
set -uo pipefail
cd "$(dirname "$0")"
[ -f 027_Erp/src/bin/Debug/Erp.exe ] || dotnet build Enterprise.sln -v q -nologo || exit 1
bash scripts/services.sh erp || exit 1
export MONO_IOMAP=all
cd 027_Erp/src/bin/Debug
if [ -z "${DISPLAY:-}" ]; then xvfb-run -a -s "-screen 0 1280x1024x24" mono Erp.exe; else mono Erp.exe; fi
bash ../../../../scripts/services.sh stop
