#!/usr/bin/env bash
# Starts the database and the stand-ins, runs the command given from the repository root, then stops them.
set -u
cd "$(dirname "$0")/.."
. scripts/services.sh
start_services || { stop_services; exit 1; }
trap stop_services EXIT
export MONO_IOMAP=all
"$@"
