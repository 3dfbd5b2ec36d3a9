#!/bin/bash
# Stand-in for the product's SQL Server: starts a private MariaDB on 127.0.0.1:3306 (the port the VDFs' servers
# leave to the client) unless it already runs, then recreates database calrevel (CALREVEL_DB) from schema.sql with user calrevel / password calrevel.
set -e
PORT=3306
DB=${CALREVEL_DB:-calrevel}
DIR=/tmp/calrevel-mariadb-$PORT
SOCK=$DIR/mysqld.sock
sql() { mariadb --no-defaults -uroot -S "$SOCK" "$@"; }
if ! sql -e 'SELECT 1' >/dev/null 2>&1; then
  mkdir -p "$DIR"
  [ -d "$DIR/data/mysql" ] || mariadb-install-db --no-defaults --user=root --datadir="$DIR/data" >"$DIR/install.log"
  setsid mariadbd --no-defaults --user=root --datadir="$DIR/data" --socket="$SOCK" --pid-file="$DIR/mariadbd.pid" \
    --bind-address=127.0.0.1 --port="$PORT" --log-error="$DIR/error.log" \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    --sql-mode=STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION </dev/null >/dev/null 2>&1 &
  for i in $(seq 60); do sql -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 0.5; done
  sql -e 'SELECT 1' >/dev/null || { cat "$DIR/error.log" >&2; exit 1; }
fi
sql <<SQL
DROP DATABASE IF EXISTS $DB;
CREATE DATABASE $DB CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'calrevel'@'%' IDENTIFIED BY 'calrevel';
CREATE USER IF NOT EXISTS 'calrevel'@'localhost' IDENTIFIED BY 'calrevel';
CREATE USER IF NOT EXISTS 'calrevel'@'127.0.0.1' IDENTIFIED BY 'calrevel';
GRANT ALL ON \`$DB\`.* TO 'calrevel'@'%', 'calrevel'@'localhost', 'calrevel'@'127.0.0.1';
SQL
sql "$DB" <"$(dirname "$0")/schema.sql"
echo "MariaDB ready on 127.0.0.1:$PORT, database $DB"
