#!/usr/bin/env bash
# Serves the example site (example/, built into example/bin) with XSP on 127.0.0.1:8080, runs the
# command given, and stops XSP. Exits with the command's code.
set -u
root=$(cd "$(dirname "$0")/.." && pwd)
log=$(mktemp)
(cd "$root/example" && exec xsp4 --root . --address 127.0.0.1 --port 8080 --nonstop) >"$log" 2>&1 &
site=$!
for _ in $(seq 60); do (exec 3<>/dev/tcp/127.0.0.1/8080) 2>/dev/null && break; sleep 1; done
"$@"
rc=$?
kill "$site" 2>/dev/null; wait "$site" 2>/dev/null
rm -f "$log"
exit $rc
