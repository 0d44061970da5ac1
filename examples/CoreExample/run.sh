#!/usr/bin/env bash
# Runs the Core example against the running Email2DB server (or its stand-in: bash .ci/services/server.sh start).
# usage: bash examples/CoreExample/run.sh [user] [password]      (the stand-in's user: admin / admin)
ROOT=$(cd "$(dirname "$0")/../.." && pwd)
DIR=/tmp/email2db-example
EXE=$ROOT/examples/CoreExample/bin/Debug/net48/CoreExample.exe
[ -f "$EXE" ] || dotnet build "$ROOT/examples/CoreExample/CoreExample.vbproj" -nologo -v q -clp:ErrorsOnly || exit 1
[ -d "$DIR/registry" ] || bash "$ROOT/001_Email2DBCoreEmail2DB/settings/make-registry.sh" "$DIR/registry" "$DIR/data/" || exit 1
MONO_IOMAP=all MONO_REGISTRY_PATH=$DIR/registry exec mono "$EXE" "$@"
