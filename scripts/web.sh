#!/bin/bash
# Starts or stops the web app 004: nginx on 127.0.0.1:$WEB_PORT (default 80, where the code's own links expect the site) in front of Debian's
# fastcgi-mono-server4 (on port WEB_PORT+1000), serving the site folder 004_mailing/src (build it first
# with dotnet build; this builds nothing). Pids, logs and nginx's files go to $RUN_DIR/web-$WEB_PORT
# (RUN_DIR defaults to run/), so copies on other ports can run side by side.
# The code links to its pages in more than one case (Login.aspx, login.aspx); Linux is case-sensitive,
# so nginx maps every request to the site's file of that name in any case (a map made at start).
# usage: [WEB_PORT=80] [RUN_DIR=run] bash scripts/web.sh start|stop
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
SITE=$ROOT/004_mailing/src
PORT=${WEB_PORT:-80}
FCGI=$((PORT + 1000))
RUN=$(mkdir -p "${RUN_DIR:-$ROOT/run}" && cd "${RUN_DIR:-$ROOT/run}" && pwd)/web-$PORT

. "$ROOT/scripts/lib.sh"

start() {
  if alive "$RUN/nginx.pid" && alive "$RUN/fcgi.pid"; then echo "web app already up on http://127.0.0.1:$PORT/"; return; fi
  stop >/dev/null
  mkdir -p "$RUN/tmp"
  # one map line per file of the site: any case of its path gives the file's own path
  local map
  map=$(cd "$SITE" && find . -path ./bin -prune -o -path ./obj -prune -o -type f \
      -regextype posix-extended -iregex '.*\.(aspx|asmx|ashx|gif|jpe?g|png|ico|css|js|html?)' -print |
    sed 's|^\./||' | awk '{ r = $0; gsub(/[.+()$^\[\]{}|]/, "\\\\&", r); printf "    \"~*^/%s$\" \"/%s\";\n", r, $0 }')
  cat > "$RUN/nginx.conf" <<CONF
daemon off;
worker_processes 1;
pid $RUN/nginx.master.pid;
error_log $RUN/nginx-error.log warn;
events { worker_connections 256; }
http {
  include /etc/nginx/mime.types;
  access_log $RUN/nginx-access.log;
  client_max_body_size 64m;
  client_body_temp_path $RUN/tmp/body; fastcgi_temp_path $RUN/tmp/fcgi;
  proxy_temp_path $RUN/tmp/proxy; uwsgi_temp_path $RUN/tmp/uwsgi; scgi_temp_path $RUN/tmp/scgi;
  map \$uri \$site_uri {
    default \$uri;
    "/" "/default.aspx";
$map
  }
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location / {
      rewrite ^ \$site_uri break;
      fastcgi_pass 127.0.0.1:$FCGI;
      fastcgi_read_timeout 600s;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
  # the vbnc shim in scripts/ compiles the Language="vb" markup; TMPDIR keeps each copy's compiled pages apart;
  # MONO_MANAGED_WATCHER: ASP.NET's file watchers poll, as inotify allows a user only 128 instances in all
  PATH=$ROOT/scripts:$PATH MONO_IOMAP=all MONO_MANAGED_WATCHER=1 TMPDIR=$RUN/tmp nohup fastcgi-mono-server4 /applications=/:"$SITE" \
      /socket=tcp:127.0.0.1:$FCGI /printlog=True > "$RUN/fcgi.log" 2>&1 &
  echo $! > "$RUN/fcgi.pid"
  nohup nginx -c "$RUN/nginx.conf" > "$RUN/nginx.out" 2>&1 &
  echo $! > "$RUN/nginx.pid"
  local code=000
  for _ in $(seq 1 300); do
    alive "$RUN/fcgi.pid" && alive "$RUN/nginx.pid" || break
    code=$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/" || true)
    case $code in 000|502|504) sleep 0.5 ;; *) break ;; esac
  done
  case $code in
    000|502|504) echo "the web app did not start, see $RUN/fcgi.log and $RUN/nginx-error.log" >&2; stop >/dev/null; exit 1 ;;
  esac
  echo "web app up on http://127.0.0.1:$PORT/ (nginx pid $(cat "$RUN/nginx.pid"), fastcgi-mono-server4 pid $(cat "$RUN/fcgi.pid"))"
}

stop() {
  stop_pids "$RUN" nginx fcgi
  echo "web app stopped"
}

run_command "${1:-}"
