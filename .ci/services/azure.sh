#!/usr/bin/env bash
# Services for tests/Azure.Tests: the Azure Storage emulator (npm azurite 3.37.0, blob/queue/table on
# 127.0.0.1:10000-10002, in memory) and the Table AtomPub stand-in (stubs/AzureTableStandIn, 127.0.0.1:10042; it also
# checks Blob requests on 10043 and Queue requests on 10044 by the library's signing rule and hands them on to azurite).
# Usage: azure.sh start|stop
cd "$(dirname "$0")/../.."
ROOT=$PWD
AZ_DIR=${AZURITE_DIR:-$HOME/.cache/email2db-azurite}
RUN=${AZURE_RUN_DIR:-/tmp/email2db-azure}
TABLE_PORT=10042

wait_port() {
  for _ in $(seq 1 60); do
    (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0
    sleep 0.5
  done
  return 1
}

stop_pid() {
  [ -f "$RUN/$1.pid" ] && kill "$(cat "$RUN/$1.pid")" 2>/dev/null
  rm -f "$RUN/$1.pid"
}

case "$1" in
start)
  mkdir -p "$RUN" "$AZ_DIR"
  if [ ! -x "$AZ_DIR/node_modules/.bin/azurite" ]; then
    (cd "$AZ_DIR" && npm install --no-audit --no-fund --loglevel=error azurite@3.37.0 >"$RUN/npm.log" 2>&1) || { cat "$RUN/npm.log"; exit 1; }
  fi
  "$AZ_DIR/node_modules/.bin/azurite" --blobHost 127.0.0.1 --queueHost 127.0.0.1 --tableHost 127.0.0.1 \
    --inMemoryPersistence --disableTelemetry --silent >"$RUN/azurite.log" 2>&1 &
  echo $! >"$RUN/azurite.pid"
  EXE=$(ls "$ROOT"/stubs/AzureTableStandIn/bin/*/net48/AzureTableStandIn.exe 2>/dev/null | head -1)
  if [ -z "$EXE" ]; then
    dotnet build "$ROOT/stubs/AzureTableStandIn/AzureTableStandIn.csproj" -nologo -v q >"$RUN/build.log" 2>&1 || { cat "$RUN/build.log"; exit 1; }
    EXE=$(ls "$ROOT"/stubs/AzureTableStandIn/bin/*/net48/AzureTableStandIn.exe | head -1)
  fi
  mono "$EXE" "http://127.0.0.1:$TABLE_PORT/" >"$RUN/table.log" 2>&1 &
  echo $! >"$RUN/table.pid"
  for p in 10000 10001 10002 $TABLE_PORT 10043 10044; do
    wait_port $p || { echo "port $p did not open"; cat "$RUN"/*.log; exit 1; }
  done
  ;;
stop)
  stop_pid table
  stop_pid azurite
  ;;
*)
  echo "usage: $0 start|stop"; exit 2 ;;
esac
exit 0
