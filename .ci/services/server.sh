#!/usr/bin/env bash
# The Email2DB server stand-in (stubs/Email2DBServer) for the tests and the example:
#   server.sh start   lay out Core's registry settings and a fresh data folder, start the stand-in in the
#                     background on https://127.0.0.1:<WebAccessPort> (8005), wait until it answers
#   server.sh stop    stop it
#   server.sh run     the same in the foreground
# Folder: $EMAIL2DB_SERVER_DIR (default /tmp/email2db-server): registry/, data/ (data/cert/ca.pem is the
# test CA a client may trust), server.log, server.pid.
set -u
ROOT=$(cd "$(dirname "$0")/../.." && pwd)
DIR=${EMAIL2DB_SERVER_DIR:-/tmp/email2db-server}
EXE=$ROOT/stubs/Email2DBServer/bin/Debug/net48/Email2DBServer.exe
export MONO_IOMAP=all MONO_REGISTRY_PATH=$DIR/registry

prepare() {
  [ -f "$EXE" ] || dotnet build "$ROOT/stubs/Email2DBServer/Email2DBServer.vbproj" -nologo -v q -clp:ErrorsOnly || exit 1
  rm -rf "$DIR/registry" "$DIR/data/store"
  bash "$ROOT/001_Email2DBCoreEmail2DB/settings/make-registry.sh" "$DIR/registry" "$DIR/data/" || exit 1
}

case "${1:-}" in
  start)
    bash "$0" stop
    prepare
    nohup mono "$EXE" "$DIR/data" >"$DIR/server.log" 2>&1 &
    echo $! >"$DIR/server.pid"
    for _ in $(seq 1 60); do
      if curl -s -o /dev/null --max-time 2 --cacert "$DIR/data/cert/ca.pem" https://127.0.0.1:8005/getlicence.xml 2>/dev/null; then
        echo "Email2DB server stand-in on https://127.0.0.1:8005/ (pid $(cat "$DIR/server.pid"))"; exit 0
      fi
      kill -0 "$(cat "$DIR/server.pid")" 2>/dev/null || break
      sleep 1
    done
    cat "$DIR/server.log"; echo "Email2DB server stand-in did not start"; exit 1 ;;
  stop)
    if [ -f "$DIR/server.pid" ]; then kill "$(cat "$DIR/server.pid")" 2>/dev/null; rm -f "$DIR/server.pid"; fi
    exit 0 ;;
  run)
    prepare
    exec mono "$EXE" "$DIR/data" ;;
  *) echo "usage: $0 start|stop|run"; exit 2 ;;
esac
