#!/bin/bash
# Hosts the page on this machine: MariaDB (port 3307), fastcgi-mono-server4 and nginx (port 8090),
# all kept under .run/.  Usage: bash site.sh start|stop|test
set -e
cd "$(dirname "$0")"
top=$PWD
run=$top/.run
db=(mariadb --no-defaults -S "$run/mysqld.sock" -uroot)

alive() { [ -f "$1" ] && kill -0 "$(cat "$1")" 2>/dev/null; }

wait_for() { # seconds, what, command...
  local n=$1 what=$2; shift 2
  until "$@" >/dev/null 2>&1; do
    n=$((n - 1)); [ $n -gt 0 ] || { echo "$what did not answer" >&2; return 1; }
    sleep 1
  done
}

build() {
  # No build servers left behind: they would outlive the script.
  for p in "$@"; do dotnet build -nologo -v q -nodeReuse:false -p:UseSharedCompilation=false "$p"; done
}

start() {
  build src/App.vbproj stubs/Stubs.vbproj
  mkdir -p "$run/tmp"

  if ! alive "$run/mysqld.pid"; then
    [ -d "$run/db/mysql" ] || mariadb-install-db --no-defaults --user=root --datadir="$run/db" >"$run/install-db.log"
    mariadbd --no-defaults --user=root --datadir="$run/db" --socket="$run/mysqld.sock" --port=3307 \
      --bind-address=127.0.0.1 --pid-file="$run/mysqld.pid" --log-error="$run/mysqld.err" \
      --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci >>"$run/mysqld.out" 2>&1 &
    echo $! >"$run/mysqld.pid"
  fi
  wait_for 60 MariaDB "${db[@]}" -e 'SELECT 1'
  "${db[@]}" <<'EOF'
CREATE DATABASE IF NOT EXISTS inventory CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'inventory'@'127.0.0.1' IDENTIFIED BY 'inventory';
CREATE USER IF NOT EXISTS 'inventory'@'localhost' IDENTIFIED BY 'inventory';
GRANT ALL PRIVILEGES ON inventory.* TO 'inventory'@'127.0.0.1';
GRANT ALL PRIVILEGES ON inventory.* TO 'inventory'@'localhost';
EOF
  # A new database gets the schema; one that has it keeps its data.
  "${db[@]}" inventory -e 'SELECT 1 FROM property' >/dev/null 2>&1 || "${db[@]}" inventory <db/schema.sql

  if ! alive "$run/fastcgi.pid"; then
    rm -f "$run/fastcgi.sock"
    MONO_IOMAP=all fastcgi-mono-server4 --applications="/Inventory:$top/src,/:$top/stubs" \
      --socket="unix:$run/fastcgi.sock" --logfile="$run/fastcgi.log" --loglevels=Standard \
      >>"$run/fastcgi.out" 2>&1 &
    echo $! >"$run/fastcgi.pid"
  fi

  if ! alive "$run/nginx.pid"; then
    cat >"$run/nginx.conf" <<EOF
user root;
pid $run/nginx.pid;
error_log $run/nginx.err;
events {}
http {
  access_log off;
  client_body_temp_path $run/tmp/body;
  fastcgi_temp_path $run/tmp/fastcgi;
  proxy_temp_path $run/tmp/proxy;
  uwsgi_temp_path $run/tmp/uwsgi;
  scgi_temp_path $run/tmp/scgi;
  server {
    listen 127.0.0.1:8090;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$run/fastcgi.sock;
    }
  }
}
EOF
    nginx -p "$run" -e "$run/nginx.err" -c "$run/nginx.conf"
  fi
  # The first request also compiles the sign-in page: give Mono time.
  wait_for 120 "The site" curl -sf -o /dev/null http://127.0.0.1:8090/login.aspx

  echo "Sign in and open the page:"
  echo "  http://127.0.0.1:8090/login.aspx?UserName=admin&ReturnUrl=/Inventory/PrefinishDocument.aspx?LangID=2%26StaffID=1%26StaffRoleID=1%26InvenID=1"
  echo "Page: http://127.0.0.1:8090/Inventory/PrefinishDocument.aspx?LangID=2&StaffID=1&StaffRoleID=1&InvenID=1"
}

stop() {
  for p in nginx fastcgi mysqld; do
    if alive "$run/$p.pid"; then
      pid=$(cat "$run/$p.pid")
      kill "$pid"
      wait "$pid" 2>/dev/null || true # reaps it where this shell started it
      while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
    fi
    rm -f "$run/$p.pid"
  done
}

case "$1" in
  start) start ;;
  stop) stop ;;
  test)
    build tests/Tests.vbproj
    trap 'stop || true' EXIT
    start
    pkgs=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')
    mono "$pkgs/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Tests.dll | tee "$run/xunit.log"
    rc=${PIPESTATUS[0]}
    sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\),.*/\1 \2 \3/p' "$run/xunit.log" |
      { read -r total errors failed; echo "$((total - errors - failed)) passed, $((errors + failed)) failed"; }
    exit $rc
    ;;
  *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
