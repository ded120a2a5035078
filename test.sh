#!/usr/bin/env bash
# Builds the library and its tests, then runs every test under Mono (with Xvfb for the toolbar).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
bash stubs/native/build.sh
export LD_LIBRARY_PATH="$PWD/stubs/native/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
dotnet build tests/JalnorexIxvorioePAPClientProfile.Tests.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServerStub.vbproj -nologo -v q

# The SQL Server stand-in on a free loopback port, with a fresh data folder holding the tests' database.
tmp=$(mktemp -d)
export EPAP_SQL_USER=papuser EPAP_SQL_PASSWORD='Pap#Test1'
mono stubs/SqlServer/bin/Debug/net48/SqlServerStub.exe 0 "$tmp/data" "$EPAP_SQL_USER" "$EPAP_SQL_PASSWORD" \
  Pap05DB=tests/Pap05DB.sql > "$tmp/server.out" &
stub=$!
trap 'kill $stub 2>/dev/null; rm -rf "$tmp"' EXIT
for _ in $(seq 100); do [ -s "$tmp/server.out" ] && break; sleep 0.1; done
EPAP_SQL_SERVER=$(head -n 1 "$tmp/server.out")
export EPAP_SQL_SERVER
out=$(mktemp)
set +e
(cd tests/bin/Debug/net48 && xvfb-run -a mono JalnorexIxvorioePAPClientProfile.Tests.exe -parallelMode none -noColor) | tee "$out"
rc=${PIPESTATUS[0]}
set -e
read -r total errors failed skipped < <(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out") || true
rm -f "$out"
echo "tests: $((${total:-0} - ${errors:-0} - ${failed:-0} - ${skipped:-0})) passed, $((${errors:-0} + ${failed:-0})) failed"
exit "$rc"
