#!/usr/bin/env bash
# Builds the library, its tests and the stand-ins, starts the SQL Server stand-in with the tests' database,
# then runs every test under Mono (with Xvfb for the toolbar).
set -euo pipefail
cd "$(dirname "$0")"
source stubs/env.sh
dotnet build tests/JalnorexIxvorioePAPClientProfile.Tests.vbproj -nologo -v q
export EPAP_SQL_USER=papuser EPAP_SQL_PASSWORD='Pap#Test1'
start_sqlserver "$EPAP_SQL_USER" "$EPAP_SQL_PASSWORD" Pap05DB=tests/Pap05DB.sql
out=$(mktemp)
set +e
(cd tests/bin/Debug/net48 && xvfb-run -a mono JalnorexIxvorioePAPClientProfile.Tests.exe -parallelMode none -noColor) | tee "$out"
rc=${PIPESTATUS[0]}
set -e
read -r total errors failed skipped < <(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out") || true
rm -f "$out"
echo "tests: $((${total:-0} - ${errors:-0} - ${failed:-0} - ${skipped:-0})) passed, $((${errors:-0} + ${failed:-0})) failed"
exit "$rc"
