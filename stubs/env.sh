# Sourced by test.sh and start.sh from the project's root: builds the stand-ins, puts the native ones on
# LD_LIBRARY_PATH and gives start_sqlserver.
export MONO_IOMAP=all
bash stubs/native/build.sh
export LD_LIBRARY_PATH="$PWD/stubs/native/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
dotnet build stubs/SqlServer/SqlServerStub.vbproj -nologo -v q

# start_sqlserver LOGIN PASSWORD DATABASE=SQLFILE...: starts the SQL Server stand-in on a free loopback port
# with a fresh data folder, exports its address as EPAP_SQL_SERVER and stops it when the script exits.
start_sqlserver() {
  sql_tmp=$(mktemp -d)
  mono stubs/SqlServer/bin/Debug/net48/SqlServerStub.exe 0 "$sql_tmp/data" "$@" > "$sql_tmp/server.out" &
  sql_pid=$!
  trap 'kill $sql_pid 2>/dev/null; rm -rf "$sql_tmp"' EXIT
  for _ in $(seq 300); do [ -s "$sql_tmp/server.out" ] && break; sleep 0.1; done
  EPAP_SQL_SERVER=$(head -n 1 "$sql_tmp/server.out")
  export EPAP_SQL_SERVER
}
