#!/usr/bin/env bash
# Sourced by test.sh and example.sh: starts and stops the SQL Server stand-in (stubs/SqlServer, built
# in Release) on a free port of 127.0.0.1 with a fresh database from src/Schema.sql.
start_standin() {
  STANDIN_DIR=$(mktemp -d)
  STANDIN_LOG="$STANDIN_DIR/standin.log"
  dotnet stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll 0 src/Schema.sql "$STANDIN_DIR/logic.db" >"$STANDIN_LOG" 2>&1 &
  STANDIN_PID=$!
  local port=""
  for _ in $(seq 1 100); do
    port=$(sed -n 's/^Listening on 127\.0\.0\.1:\([0-9]*\).*/\1/p' "$STANDIN_LOG")
    [ -n "$port" ] && break
    kill -0 "$STANDIN_PID" 2>/dev/null || break
    sleep 0.2
  done
  if [ -z "$port" ]; then
    echo "The SQL Server stand-in did not start:"; cat "$STANDIN_LOG"; return 1
  fi
  STANDIN_CONNECTION="Data Source=127.0.0.1,$port;Initial Catalog=Logic;User ID=logic;Password=logic"
}
stop_standin() {
  kill "$STANDIN_PID" 2>/dev/null
  wait "$STANDIN_PID" 2>/dev/null
  rm -rf "$STANDIN_DIR"
}
