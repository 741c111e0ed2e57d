#!/usr/bin/env bash
# Stops what scripts/start.sh started, and waits until it has ended.
run=$(cd "$(dirname "$0")/.." && pwd)/.run
for p in nginx fastcgi db; do
  [ -f "$run/$p.pid" ] || continue
  pid=$(cat "$run/$p.pid")
  kill "$pid" 2>/dev/null
  for _ in $(seq 100); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
  rm -f "$run/$p.pid"
done
exit 0
