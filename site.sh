#!/usr/bin/env bash
# Installs, builds, starts, stops and tests the pharmacy store site: nginx in front of fastcgi-mono-server4, on 127.0.0.1.
# Usage: ./site.sh install | build | start | stop | test        Settings: PORT (8080), FCGI_PORT (PORT + 1).
# install: Debian's packages (Mono, its FastCGI server, nginx, sqlite3; Chromium for the tests) and npm's; start installs, builds and serves.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD SITE=$PWD/src RUN=$PWD/.run
PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-$((${PORT:-8080} + 1))}
export PORT

install() {
  local need=""
  for p in mono-complete mono-fastcgi-server4 nginx-light sqlite3 curl chromium chromium-driver; do dpkg -s $p >/dev/null 2>&1 || need="$need $p"; done
  if [ -n "$need" ]; then apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends $need; fi
  npm install --no-audit --no-fund --loglevel=error
}

build() {
  dotnet build "$SITE/App.vbproj" -nologo -v q
  mkdir -p "$SITE/jqueryui/js"
  cp node_modules/jquery/dist/jquery.min.js "$SITE/jqueryui/js/jquery.min.js"
  cp node_modules/sweetalert/dist/sweetalert.min.js "$SITE/jqueryui/js/SweetAlert.min.js"
  [ -f "$SITE/App_Data/PharmacyStore.db" ] || sqlite3 "$SITE/App_Data/PharmacyStore.db" < "$SITE/App_Data/PharmacyStore.sql"
}

start() {
  install
  build
  stop
  mkdir -p "$RUN/bin" "$RUN/tmp"
  # Mono compiles the .aspx markup with vbnc: hand that on to the SDK's Visual Basic compiler.
  local vbc; vbc=$(ls -d "$(dirname "$(readlink -f "$(command -v dotnet)")")"/sdk/*/Roslyn/bincore/vbc.dll | sort -V | tail -n 1)
  printf '#!/bin/sh\nexec dotnet "%s" -nologo -sdkpath:/usr/lib/mono/4.5 "$@"\n' "$vbc" > "$RUN/bin/vbnc"
  chmod +x "$RUN/bin/vbnc"
  cat > "$RUN/nginx.conf" <<CONF
daemon off;
user root;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/tmp; fastcgi_temp_path $RUN/tmp; proxy_temp_path $RUN/tmp; uwsgi_temp_path $RUN/tmp; scgi_temp_path $RUN/tmp;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
  PATH="$RUN/bin:$PATH" setsid fastcgi-mono-server4 --applications=/:"$SITE" --socket=tcp:127.0.0.1:$FCGI_PORT \
    > "$RUN/fastcgi.log" 2>&1 < /dev/null & echo $! > "$RUN/fastcgi.pid"
  setsid nginx -c "$RUN/nginx.conf" > "$RUN/nginx.log" 2>&1 < /dev/null &
  for _ in $(seq 60); do
    curl -sf -o /dev/null "http://127.0.0.1:$PORT/stubs/SignIn.aspx" && { echo "Serving http://127.0.0.1:$PORT/stubs/SignIn.aspx"; return; }
    sleep 1
  done
  echo "The site did not start: see $RUN" >&2; return 1
}

stop() {
  for f in "$RUN/nginx.pid" "$RUN/fastcgi.pid"; do
    [ -f "$f" ] && { kill -- "-$(cat "$f")" 2>/dev/null || true; rm -f "$f"; }
  done
  sleep 1
}

test() {
  start
  trap stop EXIT
  dotnet test "$ROOT/tests/Tests.vbproj" -nologo
}

"${1:-start}"
