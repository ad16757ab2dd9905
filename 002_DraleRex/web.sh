#!/usr/bin/env bash
# Starts (or stops) the DraleRex web part: fastcgi-mono-server4 behind nginx on 127.0.0.1, serving src/ at /peltalia.
#   002_DraleRex/web.sh start     (port: DRALEREX_PORT, default 8080)
#   002_DraleRex/web.sh stop
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${DRALEREX_PORT:-8080}"
fcgi=$((port + 1000))
run="${DRALEREX_RUN:-/tmp/dralerex-web-$port}"
stop() {
  [ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
  [ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
  rm -f "$run/nginx.pid" "$run/fastcgi.pid"
  for i in $(seq 1 20); do ss -ltn 2>/dev/null | grep -q "127.0.0.1:$fcgi " || break; sleep 0.5; done
}
case "${1:-start}" in
  stop) stop; exit 0 ;;
  start) ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
stop
mkdir -p "$run"
# The web root is one level above /peltalia for nginx; a link named peltalia points at src/.
mkdir -p "$run/root"
ln -sfn "$here/src" "$run/root/peltalia"
sed -e "s|@PORT@|$port|g" -e "s|@FCGI@|$fcgi|g" -e "s|@ROOT@|$run/root|g" -e "s|@RUN@|$run|g" "$here/nginx.conf" > "$run/nginx.conf"
export MONO_IOMAP=all LANG=en_AU.UTF-8
# Mono's CodeDom VB provider (formula checks) runs "vbnc" from PATH: stubs/vbnc hands on to Roslyn's vbc.exe.
export PATH="$here/../stubs/vbnc:$PATH"
nohup fastcgi-mono-server4 /applications=/peltalia:"$here/src" /socket=tcp:127.0.0.1:$fcgi \
  /logfile="$run/fastcgi.log" /printlog=false > "$run/fastcgi.out" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf" -p "$run"
for i in $(seq 1 60); do
  if curl -sf -o /dev/null "http://127.0.0.1:$port/peltalia/dralerex.aspx"; then echo "DraleRex at http://127.0.0.1:$port/peltalia/"; exit 0; fi
  sleep 1
done
echo "web part did not answer; see $run" >&2
exit 1
