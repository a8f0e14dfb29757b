#!/usr/bin/env bash
# Test database setup (stands in for the site's ElriMex database server): starts MariaDB if needed, makes the
# databases elrimex (schema src/Schema/elrimex_mariadb.sql, no data) and elrimex_test (empty), the user
# elrimex/elrimex with all rights on elrimex*, and the ODBC DSNs ElriMex and ElriMexTest.
# Run as root on Debian with mariadb-server, unixodbc, odbc-mariadb installed. Idempotent: both databases
# are made afresh on every run.
set -euo pipefail
cd "$(dirname "$0")/.."
sock=/run/mysqld/mysqld.sock

if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe >/dev/null 2>&1 &)
  for _ in $(seq 60); do mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break; sleep 0.5; done
fi

mariadb --socket="$sock" <<'SQL'
DROP DATABASE IF EXISTS elrimex;
DROP DATABASE IF EXISTS elrimex_test;
CREATE DATABASE elrimex;
CREATE DATABASE elrimex_test;
CREATE USER IF NOT EXISTS 'elrimex'@'localhost' IDENTIFIED BY 'elrimex';
GRANT ALL PRIVILEGES ON `elrimex%`.* TO 'elrimex'@'localhost';
SQL
mariadb --socket="$sock" elrimex < src/Schema/elrimex_mariadb.sql

if ! odbcinst -q -d | grep -q '^\[MariaDB Unicode\]$'; then
  printf '[MariaDB Unicode]\nDriver=%s\nDescription=MariaDB Connector/ODBC(Unicode)\nThreading=0\n' \
    "$(dpkg -L odbc-mariadb | grep '/libmaodbc\.so$' | head -1)" > /tmp/emx-odbcinst.ini
  odbcinst -i -d -f /tmp/emx-odbcinst.ini >/dev/null
fi
for dsn in ElriMex:elrimex ElriMexTest:elrimex_test; do
  odbcinst -u -s -l -n "${dsn%%:*}" >/dev/null 2>&1 || true
  printf '[%s]\nDriver=MariaDB Unicode\nServer=localhost\nSocket=%s\nDatabase=%s\n' "${dsn%%:*}" "$sock" "${dsn#*:}" > /tmp/emx-odbc.ini
  odbcinst -i -s -l -f /tmp/emx-odbc.ini >/dev/null
done

echo "db-setup: MariaDB ready, DSN ElriMex -> elrimex, ElriMexTest -> elrimex_test (user elrimex/elrimex)"
