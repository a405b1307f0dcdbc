#!/usr/bin/env bash
# Starts MariaDB on this machine if it is not running, and loads db/schema.sql and example/data.sql
# into database $1 (default wingrid), for the user wingrid (password wingrid) on 127.0.0.1.
set -e
db=${1:-wingrid}
here=$(cd "$(dirname "$0")/.." && pwd)
if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld 2>/dev/null || true
  (mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
  for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -e "DROP DATABASE IF EXISTS $db; CREATE DATABASE $db;
  CREATE USER IF NOT EXISTS 'wingrid'@'127.0.0.1' IDENTIFIED BY 'wingrid';
  CREATE USER IF NOT EXISTS 'wingrid'@'localhost' IDENTIFIED BY 'wingrid';
  GRANT ALL ON $db.* TO 'wingrid'@'127.0.0.1'; GRANT ALL ON $db.* TO 'wingrid'@'localhost';"
cat "$here/db/schema.sql" "$here/example/data.sql" | mysql "$db"
