#!/usr/bin/env bash
# SELBERIO's host and test runner (see README.md).
#   scripts/site.sh install   install what is missing (Debian packages)
#   scripts/site.sh build     build the three parts and the stubs into 003_SELBERIO/src/bin
#   scripts/site.sh start     start nginx + fastcgi-mono-server4 on 127.0.0.1:$PORT (default 8080)
#   scripts/site.sh stop      stop them
#   scripts/site.sh test      install, build, start a copy of the site, run all tests, stop it
#                             (KEEP=1 leaves that copy running; xunit arguments may follow)
# SITE (default 003_SELBERIO/src) is the folder served; RUN (default /tmp/selberio-$PORT) holds
# the servers' sockets, logs and pid files.
set -u
ROOT=$(cd "$(dirname "$0")/.." && pwd)
PORT=${PORT:-8080}
SITE=${SITE:-$ROOT/003_SELBERIO/src}
RUN=${RUN:-/tmp/selberio-$PORT}

install() {
  local missing=""
  command -v mono >/dev/null && [ -e /usr/lib/mono/4.5/System.Web.dll ] || missing="$missing mono-complete"
  command -v fastcgi-mono-server4 >/dev/null || missing="$missing mono-fastcgi-server4"
  command -v nginx >/dev/null || missing="$missing nginx-light"
  if [ -n "$missing" ]; then
    apt-get update -q >/dev/null && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing >/dev/null || exit 1
  fi
}

build() {
  flock /tmp/selberio-build.lock dotnet build -nologo -v q "$ROOT/tests/SELBERIO.Tests.vbproj" || exit 1
}

start() {
  stop 2>/dev/null
  mkdir -p "$RUN"
  cat > "$RUN/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 256; }
http {
  access_log off;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi;
  scgi_temp_path $RUN/scgi;
  client_max_body_size 0;
  large_client_header_buffers 4 64k;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location = / { return 302 /Default.aspx; }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$RUN/fcgi.sock;
      fastcgi_request_buffering off;
      fastcgi_read_timeout 600;
      fastcgi_buffer_size 64k;
      fastcgi_buffers 16 64k;
    }
  }
}
CONF
  rm -f "$RUN/fcgi.sock"
  PATH="$ROOT/scripts/vb:$PATH" MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/:"$SITE" /socket=unix:"$RUN/fcgi.sock" \
    /logfile="$RUN/fcgi.log" /loglevels=Standard >"$RUN/fcgi.out" 2>&1 &
  echo $! > "$RUN/fcgi.pid"
  for _ in $(seq 100); do [ -S "$RUN/fcgi.sock" ] && break; sleep 0.2; done
  chmod 666 "$RUN/fcgi.sock" 2>/dev/null
  nginx -p "$RUN" -c "$RUN/nginx.conf" || exit 1
  for _ in $(seq 300); do
    curl -s -o /dev/null "http://127.0.0.1:$PORT/WhitePage.aspx" && break; sleep 0.5
  done
  echo "SELBERIO is at http://127.0.0.1:$PORT/Default.aspx"
}

stop() {
  [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null
  [ -f "$RUN/fcgi.pid" ] && kill -- -"$(cat "$RUN/fcgi.pid")" 2>/dev/null
  rm -f "$RUN/nginx.pid" "$RUN/fcgi.pid"
}

# Tests run against a copy of the site whose web.config points TEMP_DIR and DATABASES_DIR into
# $RUN, so a run starts from empty data and leaves the checkout alone.
runtests() {
  install
  stop 2>/dev/null
  rm -rf "$RUN" && mkdir -p "$RUN/site" "$RUN/tests"
  # Built and copied under one lock, so that another build can't change the files half-way.
  exec 9>/tmp/selberio-build.lock
  flock 9
  dotnet build -nologo -v q "$ROOT/tests/SELBERIO.Tests.vbproj" | grep -E ": error |[1-9][0-9]* Error\(s\)" ; [ "${PIPESTATUS[0]}" = 0 ] || exit 1
  (cd "$ROOT/003_SELBERIO/src" && tar cf - --exclude=obj --exclude='*.vb' --exclude='*.VB' --exclude='*.vbproj' .) | tar xf - -C "$RUN/site"
  cp -r "$ROOT/tests/bin/." "$RUN/tests/"
  flock -u 9
  sed -i "s#/var/lib/selberio/temp#$RUN/temp#; s#/var/lib/selberio/data#$RUN/data#" "$RUN/site/web.config"
  SITE=$RUN/site start >/dev/null
  local xunit
  xunit=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
  SELBERIO_URL=http://127.0.0.1:$PORT/ SELBERIO_RUN=$RUN MONO_IOMAP=all \
    mono "$xunit" "$RUN/tests/SELBERIO.Tests.dll" -noappdomain -nologo -xml "$RUN/results.xml" "$@"
  local rc=$?
  [ -n "${KEEP:-}" ] || stop
  python3 - "$RUN/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find('assembly')
    print(f"{a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
except Exception as e:
    print("0 passed, 1 failed"); sys.exit(1)
PY
  return $rc
}

case "${1:-}" in
  install) install ;;
  build) install; build ;;
  start) install; build; start ;;
  stop) stop ;;
  test) shift; PORT=${TEST_PORT:-8091}; RUN=/SELBERIO-TEST-$PORT; runtests "$@" ;;
  *) echo "usage: $0 install|build|start|stop|test [xunit args]"; exit 2 ;;
esac
