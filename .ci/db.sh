#!/usr/bin/env bash
# MariaDB for the program's "mySQL" audit option: starts the server on 127.0.0.1 when it is not running,
# creates the database and user that the program's App.config names (connectionStrings/AuditDB) and loads
# 004_SolreDor/src/db/mysql.sql. Safe to run again; under CI the database is made anew.
set -euo pipefail
cd "$(dirname "$0")/.."
cs=$(grep -o 'name="AuditDB" connectionString="[^"]*"' 004_SolreDor/src/App.config | sed 's/.*connectionString="//; s/"$//')
val() { echo "$cs" | tr ';' '\n' | grep -i "^$1=" | head -1 | cut -d= -f2-; }
db=$(val Database); usr=$(val "User ID"); pw=$(val Password)
if ! mysqladmin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  [ -d /var/lib/mysql/mysql ] || mysql_install_db --user=mysql >/dev/null
  (setsid mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
  for _ in $(seq 1 60); do mysqladmin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
# CI starts from an empty audit DB: rows left by earlier runs on this machine (a QC queue) would change what the window opens
[ "${CI:-}" != true ] || mysql -uroot -e "DROP DATABASE IF EXISTS \`$db\`"
mysql -uroot <<SQL
CREATE DATABASE IF NOT EXISTS \`$db\`;
CREATE USER IF NOT EXISTS '$usr'@'localhost' IDENTIFIED BY '$pw';
CREATE USER IF NOT EXISTS '$usr'@'127.0.0.1' IDENTIFIED BY '$pw';
GRANT ALL ON \`$db\`.* TO '$usr'@'localhost';
GRANT ALL ON \`$db\`.* TO '$usr'@'127.0.0.1';
SQL
mysql -uroot "$db" < 004_SolreDor/src/db/mysql.sql
echo "MariaDB ready: database $db, user $usr on 127.0.0.1"
