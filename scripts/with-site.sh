#!/usr/bin/env bash
# Serves the example site (example/, built into example/bin) on 127.0.0.1:8080, runs the command
# given, and stops the site. Exits with the command's code. Debian's xsp4 does not start under
# Mono 6.8 (it needs TLS types that Mono.Security no longer has), so Mono's FastCGI server from
# the same XSP package runs the site behind nginx.
set -u
root=$(cd "$(dirname "$0")/.." && pwd)
run=$(mktemp -d)
mkdir -p "$run/logs"
cat >"$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/logs/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run; fastcgi_temp_path $run; proxy_temp_path $run; uwsgi_temp_path $run; scgi_temp_path $run;
  server {
    listen 127.0.0.1:8080;
    root $root/example;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
stop() {
  nginx -c "$run/nginx.conf" -p "$run" -e "$run/logs/error.log" -s stop 2>/dev/null
  [ -n "${fastcgi:-}" ] && kill "$fastcgi" 2>/dev/null && wait "$fastcgi" 2>/dev/null
  rm -rf "$run"
}
trap stop EXIT
trap 'exit 130' INT TERM
(cd "$root/example" && exec fastcgi-mono-server4 --applications=/:. --socket=tcp:127.0.0.1:9000) >"$run/fastcgi.log" 2>&1 &
fastcgi=$!
nginx -c "$run/nginx.conf" -p "$run" -e "$run/logs/error.log"
for _ in $(seq 60); do (exec 3<>/dev/tcp/127.0.0.1/8080) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/9000) 2>/dev/null && break; sleep 1; done
"$@"
