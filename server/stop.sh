#!/usr/bin/env bash
# Stops what server/start.sh started.
export SOLMEREN_ROOT=$(cd "$(dirname "$0")/.." && pwd)
export SOLMEREN_RUN=$SOLMEREN_ROOT/run
cd "$SOLMEREN_ROOT"
if [ -f run/apache.pid ]; then
    apache2 -f "$SOLMEREN_ROOT/server/apache.conf" -k stop
    for _ in $(seq 40); do curl -sk -o /dev/null https://127.0.0.1:4444/Certificates.aspx || break; sleep 0.5; done
fi
for f in run/mod-mono.pid run/sqlserver.pid; do [ -f "$f" ] && kill -- -"$(cat "$f")" 2>/dev/null; rm -f "$f"; done
exit 0
