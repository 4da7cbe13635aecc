#!/usr/bin/env bash
# Starts the PBX stand-in (kamailio, config beside this file) in the background, unless it already
# runs. Run it inside the private network namespace (see ../sandbox.sh): it listens on 127.0.0.1:5060.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=${SOFTPHONE_RUN:-/tmp/softphone-run}/kamailio
mkdir -p "$run"
if [ -f "$run/kamailio.pid" ] && kill -0 "$(cat "$run/kamailio.pid")" 2>/dev/null; then
  exit 0
fi
setsid kamailio -f "$here/kamailio.cfg" -DD -E -P "$run/kamailio.pid" -Y "$run" >"$run/kamailio.log" 2>&1 < /dev/null &
for _ in $(seq 1 50); do
  grep -q "REGISTERED\|INFO: <core>.*ready\|tcp_main_loop\|init_tcp" "$run/kamailio.log" 2>/dev/null && break
  sleep 0.1
done
sleep 0.5
kill -0 "$(cat "$run/kamailio.pid" 2>/dev/null || echo 0)" 2>/dev/null || { cat "$run/kamailio.log"; exit 1; }
