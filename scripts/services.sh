#!/bin/bash
# Starts or stops the two Windows services of the program under Mono's mono-service (Debian's mono-4.0-service):
#   qqMailSend     003_renviDor's renviDor.exe: every 100 s it sends the due campaigns and retries failed addresses.
#   qqMaintenance  004_mailing/service's qqMaintenance.exe: every 100 s one pass of 004's qqMaintenance.DoTask
#                  (due schedules become sends, bounce and unsubscribe mailboxes, housekeeping).
# Both read the connection string that the database installer (007) wrote to the registry; the mail and name
# servers are scripts/mail.sh's. Logs and pids go to run/services/. Build first (dotnet build All.slnx).
# usage: bash scripts/services.sh start|stop
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/run/services
export MONO_IOMAP=all

. "$ROOT/scripts/lib.sh"

start_one() { # start_one NAME EXE
  local name=$1 exe
  exe=$(ls -t $2 2>/dev/null | head -1 || true)
  [ -n "$exe" ] || { echo "build $2 first (dotnet build All.slnx)" >&2; exit 1; }
  alive "$RUN/$name.pid" && return 0
  rm -f "$RUN/$name.lock"
  mono-service --no-daemon -l:"$RUN/$name.lock" -d:"$(dirname "$exe")" -n:"$name" "$exe" >>"$RUN/$name.log" 2>&1 &
  echo $! > "$RUN/$name.pid"
}

start() {
  mkdir -p "$RUN"
  start_one qqMailSend "$ROOT/003_renviDor/src/bin/*/net48/renviDor.exe"
  start_one qqMaintenance "$ROOT/004_mailing/service/bin/*/net48/qqMaintenance.exe"
  sleep 2
  for name in qqMailSend qqMaintenance; do
    alive "$RUN/$name.pid" || { echo "$name did not start, see $RUN/$name.log" >&2; exit 1; }
  done
  echo "services up: qqMailSend, qqMaintenance (logs in $RUN)"
}

stop() {
  stop_pids "$RUN" qqMaintenance qqMailSend
  rm -f "$RUN/qqMaintenance.lock" "$RUN/qqMailSend.lock"
  echo "services stopped"
}

run_command "${1:-}"
