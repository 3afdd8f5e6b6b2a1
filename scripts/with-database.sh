#!/usr/bin/env bash
# Starts a private MariaDB on 127.0.0.1:3307 with the schema in src/Database/ (uploads.sql goes
# into the uploads database), then the SQL Server stand-in on 127.0.0.1:14330, runs the command
# given, and stops both. Exits with the command's code.
set -u
root=$(cd "$(dirname "$0")/.." && pwd)
exec 9>/tmp/fenlaren-database.lock
flock 9
run=$(mktemp -d)
sock="$run/mysqld.sock"
stop() {
  [ -n "${standin:-}" ] && kill "$standin" 2>/dev/null
  [ -n "${db:-}" ] && kill "$db" 2>/dev/null && wait "$db" 2>/dev/null
  rm -rf "$run"
}
trap stop EXIT
trap 'exit 130' INT TERM
mariadb-install-db --user=root --datadir="$run/data" --auth-root-authentication-method=normal >"$run/install.log" 2>&1 || { cat "$run/install.log"; exit 1; }
mariadbd --no-defaults --skip-name-resolve --user=root --datadir="$run/data" --socket="$sock" --bind-address=127.0.0.1 --port=3307 \
  --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci >"$run/mariadb.log" 2>&1 &
db=$!
for _ in $(seq 60); do mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break; sleep 1; done
sql() { mariadb --socket="$sock" -uroot "$@"; }
sql -e "CREATE DATABASE fenlaren; CREATE DATABASE fenlaren_up;
  CREATE USER 'fenlaren'@'%' IDENTIFIED BY 'fenlaren';
  GRANT ALL ON fenlaren.* TO 'fenlaren'@'%'; GRANT ALL ON fenlaren_up.* TO 'fenlaren'@'%';" || exit 1
for f in "$root"/src/Database/*.sql; do
  [ -e "$f" ] || continue
  target=fenlaren; [ "$(basename "$f")" = uploads.sql ] && target=fenlaren_up
  sql "$target" <"$f" || { echo "schema load failed: $f"; exit 1; }
done
if [ -n "${FENLAREN_SAMPLE_DATA:-}" ]; then sql fenlaren <"$root/$FENLAREN_SAMPLE_DATA" || exit 1; fi
mono "$root/stubs/SqlServerStandIn/bin/Release/net48/SqlServerStandIn.exe" >"$run/standin.log" 2>&1 &
standin=$!
for _ in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 1; done
FENLAREN_DB_SOCKET="$sock" "$@"
