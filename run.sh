#!/usr/bin/env bash
# Installs what is missing, then
#   ./run.sh test    builds and runs the tests
#   ./run.sh start   builds and serves the library on localhost:$AUTOPROV_PORT (default 8080)
#   ./run.sh stop    stops the server
set -euo pipefail
cd "$(dirname "$0")"

packages="mono-devel libmono-sqlite4.0-cil libsqlite3-0"
var="$PWD/var"
site="$var/site"
port="${AUTOPROV_PORT:-8080}"

install_missing() {
  local missing=""
  for p in "$@"; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
  if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
  fi
}

case "${1:-}" in
  test)
    install_missing $packages
    dotnet test tests/AutoprovLibs.Tests
    ;;
  start)
    install_missing $packages mono-fastcgi-server4 nginx sqlite3
    "$0" stop
    dotnet build src -o "$site/bin"
    cp src/web.config "$site/"
    mkdir -p "$site/App_Data"
    [ -f "$site/App_Data/autoprov.db" ] || sqlite3 "$site/App_Data/autoprov.db" < src/schema.sql
    cat > "$var/nginx.conf" <<CONF
pid $var/nginx.pid;
error_log $var/nginx-error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$var/fastcgi.sock;
    }
  }
}
CONF
    (cd "$site" && MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/:"$site" /socket=unix:"$var/fastcgi.sock" >"$var/fastcgi.log" 2>&1 &)
    for _ in $(seq 50); do [ -S "$var/fastcgi.sock" ] && break; sleep 0.2; done
    chmod 666 "$var/fastcgi.sock"
    nginx -c "$var/nginx.conf" -p "$var"
    echo "serving on http://localhost:$port/"
    ;;
  stop)
    [ -f "$var/nginx.pid" ] && kill "$(cat "$var/nginx.pid")" 2>/dev/null || true
    pkill -f "fastcgi-mono-server4.exe .*$var/fastcgi.sock" || true
    rm -f "$var/nginx.pid" "$var/fastcgi.sock"
    ;;
  *)
    echo "usage: $0 test|start|stop" >&2
    exit 2
    ;;
esac
