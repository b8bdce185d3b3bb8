#!/bin/bash
# Installs the database the way a user does it with 007: runs InstallDatabase.exe (its build output,
# beside which the build puts RenbemexMail/db/script/Create*.Sql) under Xvfb with MONO_IOMAP=all and
# drives the form with xdotool: server 127.0.0.1, SQL Server authentication, user sa, password
# renviDor1, "install". When renviDor exists already, the question is answered "yes" (replace it) or,
# with the argument "no", "no" (install under the next free name renviDor2, renviDor3, ...).
# The form writes the connection string to HKLM\Software\RenbemexMail\strCon, which 003 and 004 read.
# Needs the database up (bash scripts/db.sh start). usage: bash scripts/installdb.sh [yes|no]
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
OUT=$ROOT/007_InstallDatabase/src/bin/Debug/net48
[ -f "$OUT/InstallDatabase.exe" ] || { echo "build 007 first (dotnet build All.slnx)" >&2; exit 1; }
case "${1:-yes}" in yes) ANSWER="shift+Tab space" ;; no) ANSWER=space ;; *) echo "usage: $0 [yes|no]" >&2; exit 2 ;; esac
REG=/etc/mono/registry/LocalMachine/software/renbemexmail/values.xml
BEFORE=$(stat -c %Y.%s "$REG" 2>/dev/null || echo none)
export ANSWER REG BEFORE MONO_IOMAP=all
cd "$OUT"
timeout 300 xvfb-run -a -s "-screen 0 800x600x24" bash -c '
  mono InstallDatabase.exe & pid=$!
  trap "kill $pid 2>/dev/null" EXIT
  W=$(timeout 60 xdotool search --sync --onlyvisible --name "^install SQL database$" | head -1)
  [ -n "$W" ] || { echo "the install form did not open" >&2; exit 1; }
  sleep 1
  clear="End $(printf "BackSpace %.0s" $(seq 40))"
  # A click puts the focus into the server box; Tab then goes on in the tab order of the form:
  # the checked radio button (rbSqlAuth, SQL Server authentication), login name, password, "install".
  xdotool mousemove --window $W 240 44 click 1
  xdotool key $clear; xdotool type 127.0.0.1
  xdotool key Tab Tab $clear; xdotool type sa
  xdotool key Tab; xdotool type renviDor1
  xdotool key Tab space
  for _ in $(seq 1 240); do
    sleep 0.5
    if [ "$(stat -c %Y.%s "$REG" 2>/dev/null || echo none)" != "$BEFORE" ]; then
      echo "database installed: $(grep -o "Database=[^<\"]*" "$REG" | head -1)"; exit 0
    fi
    Q=$(xdotool search --onlyvisible --name "^Do you want to coninue\?$" 2>/dev/null | head -1 || true)
    if [ -n "$Q" ]; then xdotool key --window $Q $ANSWER; sleep 1; fi  # "No" has the focus
    if xdotool search --onlyvisible --name "^error$" >/dev/null 2>&1; then
      echo "the install form reported an error" >&2; exit 1
    fi
  done
  echo "the install did not finish (wrong login? is the database up?)" >&2; exit 1
' 2> >(grep -v XGetInputFocus >&2)
