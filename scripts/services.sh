# Sourced by test.sh and start-service.sh: installs what is missing, starts and stops
# the database and the stand-ins in stubs/. Everything runs on 127.0.0.1; state lives in $RUN.
export RUN="${RUN:-$PWD/run}"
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
  # MariaDB in a fresh data folder, behind the SQL Server stand-in (TDS on 1433); then the schema.
  mariadb-install-db --no-defaults --datadir="$RUN/mariadb" --user=root --skip-test-db >"$RUN/mariadb-install.log" 2>&1 || return 1
  start_bg mariadb mariadbd --no-defaults --datadir="$RUN/mariadb" --socket="$RUN/mariadb.sock" --port=3307 --bind-address=127.0.0.1 \
    --lower_case_table_names=1 --user=root --skip-grant-tables; wait_port 3307 || return 1
  mariadb --socket="$RUN/mariadb.sock" -e "CREATE DATABASE Clinic" || return 1
  start_bg sqlserver mono stubs/SqlServer/bin/Debug/SqlServerStandIn.exe 1433 3307; wait_port 1433 || return 1
  mono stubs/SqlServer/bin/Debug/SqlServerStandIn.exe apply DAL/schema.sql 3307 Clinic >"$RUN/schema.log" || return 1
  start_bg payway mono stubs/PayWay/bin/Debug/PayWay.exe 8401 "$RUN/payway.cer"; wait_port 8401 || return 1
  start_bg eway mono stubs/Eway/bin/Debug/Eway.exe 8402 87654321 clinic@standin StandIn1 500000; wait_port 8402 || return 1
  start_bg smtpsink mono stubs/SmtpSink/bin/Debug/SmtpSink.exe 2525 "$RUN/mail"; wait_port 2525 || return 1
  start_bg downloads mono stubs/Downloads/bin/Debug/Downloads.exe 8407 "$RUN/downloads"; wait_port 8407 || return 1
  start_bg checkout mono stubs/Checkout/bin/Debug/Checkout.exe 8403 8404 8405; wait_port 8405 || return 1
  start_bg timeserver mono stubs/TimeServer/bin/Debug/TimeServer.exe 8406 120
}
# prepare: installs what is missing, builds every part, starts the services and stops them on exit.
prepare() {
  install_missing || exit 1
  dotnet build PracticeManagement.slnx -nologo -v q || exit 1
  start_services || { stop_services; exit 1; }
  trap stop_services EXIT
  export MONO_IOMAP=all
}
stop_services() {
  for f in "$RUN"/*.pid; do [[ -f $f ]] && kill "$(cat "$f")" 2>/dev/null; done
  for _ in $(seq 100); do [[ -f $RUN/mariadb.pid ]] && kill -0 "$(cat "$RUN/mariadb.pid")" 2>/dev/null || break; sleep 0.1; done
  return 0
}
