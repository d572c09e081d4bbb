#!/usr/bin/env bash
# SELBERIO's host and test runner (see README.md).
#   scripts/site.sh install   install what is missing (Debian packages)
#   scripts/site.sh build     build the three parts and the stubs into 003_SELBERIO/src/bin
#   scripts/site.sh start     start Apache + mod-mono-server4 on 127.0.0.1:$PORT (default 8080)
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
  command -v apache2 >/dev/null || missing="$missing apache2"
  [ -e /usr/lib/apache2/modules/mod_mono.so ] || missing="$missing libapache2-mod-mono"
  command -v mod-mono-server4 >/dev/null || missing="$missing mono-apache-server4"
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
  cat > "$RUN/apache2.conf" <<CONF
ServerRoot /etc/apache2
ServerName 127.0.0.1
Listen 127.0.0.1:$PORT
PidFile $RUN/apache2.pid
DefaultRuntimeDir $RUN
ErrorLog $RUN/apache2-error.log
User www-data
Group www-data
LoadModule mpm_event_module /usr/lib/apache2/modules/mod_mpm_event.so
LoadModule authz_core_module /usr/lib/apache2/modules/mod_authz_core.so
LoadModule alias_module /usr/lib/apache2/modules/mod_alias.so
LoadModule mono_module /usr/lib/apache2/modules/mod_mono.so
LimitRequestBody 0
LimitRequestLine 65536
LimitRequestFieldSize 65536
DocumentRoot $SITE
MonoUnixSocket default $RUN/mono.sock
MonoRunXSP default False
MonoApplications default "/:$SITE"
RedirectMatch 302 ^/\$ /Default.aspx
<Location />
  SetHandler mono
</Location>
CONF
  # mod-mono-server4 exits when web.config changes: the loop starts it again. Its socket must be
  # writable for Apache's workers (www-data).
  PATH="$ROOT/scripts/vb:$PATH" MONO_IOMAP=all setsid bash -c 'while :; do
      rm -f "$0/mono.sock"
      mod-mono-server4 --filename "$0/mono.sock" --applications /:"$1" --nonstop >>"$0/mono.log" 2>&1 &
      for _ in $(seq 100); do [ -S "$0/mono.sock" ] && break; sleep 0.2; done
      chmod 666 "$0/mono.sock"
      wait $!
    done' "$RUN" "$SITE" >/dev/null 2>&1 &
  echo $! > "$RUN/mono.pid"
  apache2 -f "$RUN/apache2.conf" -k start || exit 1
  for _ in $(seq 300); do
    curl -sf -o /dev/null "http://127.0.0.1:$PORT/WhitePage.aspx" && break; sleep 0.5
  done
  echo "SELBERIO is at http://127.0.0.1:$PORT/Default.aspx"
}

stop() {
  [ -f "$RUN/apache2.pid" ] && kill "$(cat "$RUN/apache2.pid")" 2>/dev/null
  [ -f "$RUN/mono.pid" ] && kill -- -"$(cat "$RUN/mono.pid")" 2>/dev/null
  rm -f "$RUN/apache2.pid" "$RUN/mono.pid"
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
