#!/usr/bin/env bash
# Builds the example and the stand-ins, starts the SQL Server stand-in with the example's data and then the
# example (under Xvfb where there is no display); the stand-in stops when the example closes.
set -euo pipefail
cd "$(dirname "$0")"
source stubs/env.sh
dotnet build examples/ePAPExample/ePAPExample.vbproj -nologo -v q
user=papuser password='Pap#Example1'
start_sqlserver "$user" "$password" Pap05DB=examples/ePAPExample/Product.sql
run=(mono examples/ePAPExample/bin/Debug/net48/ePAPExample.exe "$EPAP_SQL_SERVER" Pap05DB "$user" "$password")
if [ -n "${DISPLAY:-}" ]; then "${run[@]}"; else xvfb-run -a "${run[@]}"; fi
