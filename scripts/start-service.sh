#!/usr/bin/env bash
# Builds everything, starts MariaDB and the stand-ins (scripts/services.sh, which applies the schema),
# then runs the ZeroTouch service in the foreground under mono-service; Ctrl+C stops it and the stand-ins.
set -u
cd "$(dirname "$0")/.."
. scripts/services.sh
prepare
mono-service --no-daemon -l:"$RUN/ZeroTouchService.lock" ZeroTouchPaymentService/src/bin/Debug/ZeroTouchPaymentService.exe
