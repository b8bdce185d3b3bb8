#!/bin/bash
# Starts or stops the database of this project: a private MariaDB (Debian's package; data in run/mariadb,
# 127.0.0.1:3307 and a unix socket, not the system service) and the SQL Server stand-in stubs/TdsServer
# (mono, 127.0.0.1:1433), which hands the T-SQL it gets on to that MariaDB. Logs: run/mariadb/*.log, run/tds.log.
# usage: bash scripts/db.sh start|stop
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/run
DB=$RUN/mariadb
# the socket lives in /tmp: a unix socket path must stay short, wherever the repository is
SOCK=/tmp/mariadb-$(echo "$ROOT" | md5sum | cut -c1-8).sock

wait_for() { # wait_for SECONDS command...
  local n=$1; shift
  for _ in $(seq 1 $((n * 4))); do "$@" >/dev/null 2>&1 && return 0; sleep 0.25; done
  return 1
}
. "$ROOT/scripts/lib.sh"

start() {
  mkdir -p "$DB"
  cat > "$DB/my.cnf" <<CNF
[mysqld]
datadir=$DB/data
socket=$SOCK
pid-file=$DB/mysqld.pid
port=3307
bind-address=127.0.0.1
lower_case_table_names=1
character-set-server=utf8mb4
collation-server=utf8mb4_general_ci
sql_mode=NO_ENGINE_SUBSTITUTION
log_bin_trust_function_creators=1
skip-log-bin
innodb_buffer_pool_size=64M
max_connections=300
CNF
  if ! alive "$RUN/mariadb.pid"; then
    local first=0
    if [ ! -d "$DB/data/mysql" ]; then
      mariadb-install-db --defaults-file="$DB/my.cnf" --user=root --skip-test-db >"$DB/install.log" 2>&1
      first=1
    fi
    mariadbd --defaults-file="$DB/my.cnf" --user=root >"$DB/mariadbd.log" 2>&1 &
    echo $! > "$RUN/mariadb.pid"
    wait_for 60 mariadb-admin --socket="$SOCK" -uroot ping || { echo "MariaDB did not start, see $DB/mariadbd.log" >&2; exit 1; }
    if [ $first = 1 ]; then
      mariadb --socket="$SOCK" -uroot -e "CREATE USER IF NOT EXISTS 'tds'@'127.0.0.1' IDENTIFIED BY 'tds-stand-in';
        GRANT ALL PRIVILEGES ON *.* TO 'tds'@'127.0.0.1' WITH GRANT OPTION;"
    fi
  fi
  if ! alive "$RUN/tds.pid"; then
    local exe
    exe=$(ls -t "$ROOT"/stubs/TdsServer/bin/*/net48/TdsServer.exe 2>/dev/null | head -1 || true)
    [ -n "$exe" ] || { echo "build stubs/TdsServer first (dotnet build All.slnx)" >&2; exit 1; }
    mono "$exe" >"$RUN/tds.log" 2>&1 &
    echo $! > "$RUN/tds.pid"
    wait_for 60 port_open 1433 || { echo "the SQL Server stand-in did not start, see $RUN/tds.log" >&2; exit 1; }
  fi
  echo "database up: MariaDB on 127.0.0.1:3307, SQL Server stand-in on 127.0.0.1:1433"
}

stop() {
  stop_pids "$RUN" tds mariadb
  echo "database stopped"
}

run_command "${1:-}"
