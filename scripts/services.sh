# Sourced by test.sh and start-service.sh: installs what is missing, starts and stops
# the database and the stand-ins in stubs/. Everything runs on 127.0.0.1; state lives in $RUN.
RUN="${RUN:-$PWD/run}"
install_missing() {
  local need=()
  command -v mono >/dev/null || need+=(mono-complete)
  command -v mariadbd >/dev/null || need+=(mariadb-server)
  if ((${#need[@]})); then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null || return 1
  fi
}
# start_bg NAME CMD...: starts a stand-in in the background, its output in $RUN/NAME.log
start_bg() {
  local name=$1; shift
  "$@" >"$RUN/$name.log" 2>&1 &
  echo $! >"$RUN/$name.pid"
}
# wait_port PORT: waits up to 30 s for a listener on 127.0.0.1:PORT
wait_port() {
  for _ in $(seq 300); do (exec 3<>/dev/tcp/127.0.0.1/"$1") 2>/dev/null && return 0; sleep 0.1; done
  echo "nothing listens on port $1" >&2; return 1
}
start_services() {
  rm -rf "$RUN"; mkdir -p "$RUN"
}
stop_services() {
  for f in "$RUN"/*.pid; do [[ -f $f ]] && kill "$(cat "$f")" 2>/dev/null; done
  return 0
}
