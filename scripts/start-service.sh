#!/usr/bin/env bash
# Builds everything, starts MariaDB and the stand-ins (scripts/services.sh, which applies the schema),
# then runs the ZeroTouch service in the foreground under mono-service; Ctrl+C stops it and the stand-ins.
set -u
cd "$(dirname "$0")/.."
. scripts/services.sh
install_missing || exit 1
dotnet build PracticeManagement.slnx -nologo -v q || exit 1
start_services || { stop_services; exit 1; }
trap stop_services EXIT
export MONO_IOMAP=all
mono-service --no-daemon -l:"$RUN/ZeroTouchService.lock" 006_ZeroTouchPaymentService/src/bin/Debug/ZeroTouchPaymentService.exe
