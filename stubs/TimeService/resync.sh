#!/bin/sh
# Stand-in for the machine's time service command (w32tm /resync on Windows), which
# TimeCheck.BackgroundCheck runs when the clock is off. Changes nothing: appends one line saying it
# was called, with its arguments, to $RUN/timeservice.log (RUN defaults to ./run).
echo "$(date -u +%FT%TZ) resync $*" >> "${RUN:-run}/timeservice.log"
