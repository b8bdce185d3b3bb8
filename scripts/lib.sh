# Shared by the start/stop scripts: process ids kept in files, ports on 127.0.0.1.
alive() { [ -f "$1" ] && kill -0 "$(cat "$1")" 2>/dev/null; }
port_open() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }

# stop_pids DIR NAME...: ends each process whose id stands in DIR/NAME.pid, waits for it, drops the file
stop_pids() {
  local dir=$1 p pid; shift
  for p in "$@"; do
    if alive "$dir/$p.pid"; then
      pid=$(cat "$dir/$p.pid")
      kill "$pid"
      for _ in $(seq 1 120); do kill -0 "$pid" 2>/dev/null || break; sleep 0.25; done
    fi
    rm -f "$dir/$p.pid"
  done
}

# run_command start|stop: calls the script's own start or stop
run_command() {
  case "${1:-}" in
    start) start ;;
    stop) stop ;;
    *) echo "usage: $0 start|stop" >&2; exit 2 ;;
  esac
}
