#!/usr/bin/env bash
# Lays out Core's registry settings for Mono: make-registry.sh REGDIR DATADIR
# Then run the program with MONO_REGISTRY_PATH=REGDIR. The licence key is shipped empty:
# the trial marker is the program's own to write on its first run.
set -e
here=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$1" "$2"
cp -r "$here/registry/." "$1/"
sed -i "s|@DATADIR@|$2|" "$1/LocalMachine/software/lorlaro/email2db/3/settings/values.xml"
