#!/usr/bin/env bash
# The forum's commands: install | build | start | stop | test   (see README.md)
set -u
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/run
PORT=${FORUM_PORT:-8080}
FCGIPORT=${FORUM_FCGI_PORT:-9000}
SQLPORT=1433
SQLDLL=$ROOT/stubs/SqlServer/bin/Release/net10.0/SqlServer.dll
export PATH=$ROOT/stubs:$PATH
export LD_LIBRARY_PATH=$ROOT/stubs/kernel32${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
export MONO_IOMAP=all MONO_REGISTRY_PATH=$RUN/registry

wait_port() { # port seconds
  for _ in $(seq 1 "$2"); do (exec 3<>/dev/tcp/127.0.0.1/"$1") 2>/dev/null && return 0; sleep 1; done
  echo "port $1 did not open" >&2; return 1
}

install() {
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mono-fastcgi-server4 nginx-light gcc make tesseract-ocr >/dev/null
}

build() {
  make -s -C "$ROOT/stubs/kernel32" &&
  dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -c Release -nologo -v q &&
  dotnet build "$ROOT/src/ObvoTorForum.vbproj" -nologo -v q
}

start() {
  mkdir -p "$RUN/data" "$RUN/logs" "$RUN/tmp" \
    "$RUN/registry/LocalMachine/software/microsoft/internet explorer/version vector"
  cd "$RUN" || exit 1
  if [ ! -f data/ObvoTorForum.db ]; then
    for f in "$ROOT"/src/Database/ObvoTorForum.sql "$ROOT"/src/Database/Template_*.sql; do
      [ -f "$f" ] || continue
      dotnet "$SQLDLL" --data data --script ObvoTorForum "$f" || { rm -f data/ObvoTorForum.db; exit 1; }
    done
  fi
  nohup dotnet "$SQLDLL" --port $SQLPORT --data data >logs/sqlserver.log 2>&1 &
  echo $! >sqlserver.pid
  wait_port $SQLPORT 30 || exit 1
  nohup fastcgi-mono-server4 --applications=/:"$ROOT/src/Web" --socket=tcp:127.0.0.1:$FCGIPORT \
    >logs/fastcgi.log 2>&1 &
  echo $! >fastcgi.pid
  wait_port $FCGIPORT 30 || exit 1
  sed -e "s#@ROOT@#$ROOT#g" -e "s#@RUN@#$RUN#g" -e "s#@PORT@#$PORT#g" -e "s#@FCGIPORT@#$FCGIPORT#g" "$ROOT/conf/nginx.conf" >nginx.conf
  nginx -c "$RUN/nginx.conf" -p "$RUN" -e "$RUN/logs/nginx-error.log" || exit 1
  curl -s -o /dev/null --max-time 300 "http://127.0.0.1:$PORT/FAQ.aspx" || true
  echo "forum: http://127.0.0.1:$PORT/  admin: http://127.0.0.1:$PORT/admin_login.aspx"
}

stop() {
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -p "$RUN" -e "$RUN/logs/nginx-error.log" -s stop 2>/dev/null
  for p in fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && { kill "$(cat "$RUN/$p.pid")" 2>/dev/null; rm -f "$RUN/$p.pid"; }
  done
  sleep 1
}

test_() {
  stop; rm -rf "$RUN/data"
  start || { stop; exit 1; }
  dotnet test "$ROOT/tests/ForumTests.vbproj" --logger "console;verbosity=normal" "$@"
  rc=$?
  stop
  return $rc
}

case "${1:-}" in
  install) install ;;
  build) build ;;
  start) start ;;
  stop) stop ;;
  test) shift; test_ "$@" ;;
  *) echo "usage: $0 install|build|start|stop|test" >&2; exit 2 ;;
esac
