#!/usr/bin/env bash
# The project's private MariaDB (stands in for SQL Server): scripts/db.sh start|stop|reset
# Data folder .data/mariadb (git-ignored), listening on 127.0.0.1 and the port from db/db.env.
# start: creates the data folder, the database, its user and the tables from db/schema.sql when
#        the folder is new, then starts the server in the background and waits for it.
# stop:  stops the server by its own pid file.
# reset: drops the database and creates it again from db/schema.sql (starts the server if needed).
set -eu
cd "$(dirname "$0")/.."
. db/db.env
root=$PWD/.data
data=$root/mariadb; run=$root/run
sock=$run/mariadb.sock; pidf=$run/mariadb.pid; log=$run/mariadb.log
if ! command -v mariadbd >/dev/null && [ ! -x /usr/sbin/mariadbd ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
server=$(command -v mariadbd || echo /usr/sbin/mariadbd)
# SQL Server reads '\' as a plain character and compares table names without case.
opts=(--datadir="$data" --socket="$sock" --pid-file="$pidf" --bind-address=127.0.0.1 --port="$DB_PORT"
      --lower-case-table-names=1 --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci
      --sql-mode=NO_BACKSLASH_ESCAPES,STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION
      --skip-log-bin --user="$(id -un)")
sql() { mariadb --no-defaults --socket="$sock" -u"$(id -un)" "$@"; }
tcp() { mariadb --no-defaults -h127.0.0.1 -P"$DB_PORT" -u"$DB_USER" -p"$DB_PASSWORD" "$@"; }

running() { [ -f "$pidf" ] && kill -0 "$(cat "$pidf")" 2>/dev/null; }

load_schema() {
  tcp -e "DROP DATABASE IF EXISTS \`$DB_NAME\`; CREATE DATABASE \`$DB_NAME\`;"
  tcp "$DB_NAME" < db/schema.sql
}

start() {
  # Ours, on the port the settings now give; ours on another port is stopped first.
  if running; then tcp -e "SELECT 1" >/dev/null 2>&1 && { ensure_db; return 0; }; stop; fi
  # Another work tree's server already on the port serves as well (same settings); it is not ours to stop.
  tcp -e "SELECT 1" >/dev/null 2>&1 && { echo "using the MariaDB already on port $DB_PORT"; ensure_db; return 0; }
  mkdir -p "$run"
  local new=0
  if [ ! -d "$data/mysql" ]; then
    new=1
    mariadb-install-db --no-defaults "${opts[@]}" --skip-test-db --auth-root-authentication-method=socket >"$run/install.log" 2>&1 \
      || { cat "$run/install.log"; exit 1; }
  fi
  "$server" --no-defaults "${opts[@]}" --log-error="$log" >/dev/null 2>&1 &
  for _ in $(seq 1 60); do
    mariadb-admin --no-defaults --socket="$sock" -u"$(id -un)" ping >/dev/null 2>&1 && break
    sleep 0.5
  done
  running || { cat "$log"; echo "MariaDB did not start" >&2; exit 1; }
  if [ $new = 1 ]; then
    sql -e "CREATE USER '$DB_USER'@'127.0.0.1' IDENTIFIED BY '$DB_PASSWORD';
            CREATE USER '$DB_USER'@'localhost' IDENTIFIED BY '$DB_PASSWORD';
            GRANT ALL ON \`$DB_NAME\`.* TO '$DB_USER'@'127.0.0.1', '$DB_USER'@'localhost';
            GRANT ALL ON dbo.* TO '$DB_USER'@'127.0.0.1', '$DB_USER'@'localhost';"
    load_schema
  fi
  ensure_db
}

# A database dropped meanwhile (e.g. by another work tree's reset on a shared server) is made anew.
ensure_db() { tcp -e "USE \`$DB_NAME\`" >/dev/null 2>&1 || load_schema; }

stop() {
  running || return 0
  local pid; pid=$(cat "$pidf")
  kill "$pid"
  for _ in $(seq 1 60); do kill -0 "$pid" 2>/dev/null || return 0; sleep 0.5; done
  echo "MariaDB (pid $pid) did not stop" >&2; exit 1
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  reset) start; load_schema ;;
  *) echo "usage: $0 start|stop|reset" >&2; exit 2 ;;
esac
