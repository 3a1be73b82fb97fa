#!/usr/bin/env bash
# Starts MariaDB on 127.0.0.1 (if not already up), creates database/user pwnet and loads db/schema.sql and db/seed.sql.
# Env: PWNET_DB_PORT (3306), PWNET_DB_DATADIR (/var/lib/mysql), PWNET_DB_SOCKET (/run/mysqld/mysqld.sock),
#      PWNET_DB_RESET=1 drops database pwnet (and empties the archive folder of PWNET_ROOT) first. Idempotent.
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
PORT="${PWNET_DB_PORT:-3306}"
DATADIR="${PWNET_DB_DATADIR:-/var/lib/mysql}"
SOCK="${PWNET_DB_SOCKET:-/run/mysqld/mysqld.sock}"
LOG="${PWNET_DB_LOG:-/tmp/pwnet-mariadb.log}"
sql() { mariadb --no-defaults --default-character-set=utf8mb4 -uroot --socket="$SOCK" "$@"; }
up() { mariadb-admin --no-defaults -uroot --socket="$SOCK" ping >/dev/null 2>&1; }

if ! up; then
  mkdir -p "$DATADIR" "$(dirname "$SOCK")"
  chown mysql:mysql "$(dirname "$SOCK")"
  if [ ! -d "$DATADIR/mysql" ]; then
    chown mysql:mysql "$DATADIR"
    mariadb-install-db --no-defaults --user=mysql --datadir="$DATADIR" --auth-root-authentication-method=socket \
      --lower-case-table-names=1 >"$LOG" 2>&1
  fi
  chown -R mysql:mysql "$DATADIR"
  setsid mariadbd --no-defaults --user=mysql --datadir="$DATADIR" --socket="$SOCK" --port="$PORT" \
    --bind-address=127.0.0.1 --pid-file="$(dirname "$SOCK")/pwnet-mariadb.pid" --log-error="$LOG" \
    --lower-case-table-names=1 --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    --sql-mode=NO_ENGINE_SUBSTITUTION --skip-name-resolve </dev/null >/dev/null 2>&1 &
  for i in $(seq 60); do up && break; sleep 1; done
  up || { echo "MariaDB did not start; see $LOG" >&2; tail -20 "$LOG" >&2; exit 1; }
fi

# a reset drops the archive's records: its files go too, else the restarted document numbers meet them (er_FILE_EXIST)
[ "${PWNET_DB_RESET:-0}" = 1 ] && sql -e "DROP DATABASE IF EXISTS pwnet; DROP DATABASE IF EXISTS lannetia_fil" && rm -rf "${PWNET_ROOT:-/srv/pwnet}/Archivio"/*
sql <<SQL
CREATE DATABASE IF NOT EXISTS pwnet CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'pwnet'@'127.0.0.1' IDENTIFIED BY 'pwnet';
CREATE USER IF NOT EXISTS 'pwnet'@'localhost' IDENTIFIED BY 'pwnet';
GRANT ALL PRIVILEGES ON pwnet.* TO 'pwnet'@'127.0.0.1';
GRANT ALL PRIVILEGES ON pwnet.* TO 'pwnet'@'localhost';
FLUSH PRIVILEGES;
SQL
sql pwnet <"$ROOT/db/schema.sql"
sql pwnet <"$ROOT/db/seed.sql"
# the production system's libraries that 006 page 9 names through the second connection: stubs/Lannetia's stand-in
sql <"$ROOT/stubs/Lannetia/lannetia.sql"

# ODBC driver under the name the connection strings use
if ! odbcinst -q -d -n "MariaDB Unicode" >/dev/null 2>&1; then
  LIB="$(find /usr/lib -name libmaodbc.so 2>/dev/null | head -1)"
  [ -n "$LIB" ] || { echo "libmaodbc.so not found: install odbc-mariadb" >&2; exit 1; }
  printf '[MariaDB Unicode]\nDriver=%s\nDescription=MariaDB Connector/ODBC(Unicode)\nThreading=2\n' "$LIB" >/tmp/pwnet-odbc.ini
  odbcinst -i -d -f /tmp/pwnet-odbc.ini >/dev/null
fi
# the driver manager serialises the calls on each connection (Threading=2): Mono's finalizer frees undisposed statement
# handles on its own thread, and the driver must not serve that on a connection another thread is using (the other call
# then hangs); not over the whole environment (3), where a call waiting on a row lock holds every other connection, also
# the one whose transaction holds that lock, until the lock wait times out
INI="$(odbcinst -j | sed -n 's/^DRIVERS\.*: //p')"
if [ -f "$INI" ]; then
  awk '/^\[/{ if (s && !t) print "Threading=2"; s=($0=="[MariaDB Unicode]"); t=0 }
       s && /^Threading=/{ $0="Threading=2"; t=1 } { print } END{ if (s && !t) print "Threading=2" }' "$INI" >/tmp/pwnet-odbcinst.ini \
    && cat /tmp/pwnet-odbcinst.ini >"$INI"
fi
echo "MariaDB up on 127.0.0.1:$PORT (database pwnet, user pwnet/pwnet)"
