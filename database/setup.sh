#!/usr/bin/env bash
# Starts the PackGest database on MariaDB (SQL Server's replacement): installs mariadb-server when
# it is missing, starts it, creates the database packgest and its user, and loads every .sql file.
# The database is made anew each time; PACKGEST_DB names another database in its place.
set -euo pipefail
cd "$(dirname "$0")"
db=${PACKGEST_DB:-packgest}
sudo=$([ "$(id -u)" = 0 ] || echo sudo)
if ! command -v mariadbd >/dev/null 2>&1 && [ ! -x /usr/sbin/mariadbd ]; then
    $sudo apt-get update -qq
    DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -qq mariadb-server >/dev/null
fi
if ! $sudo mariadb-admin ping --silent >/dev/null 2>&1; then
    $sudo service mariadb start >/dev/null
fi
$sudo mariadb <<SQL
DROP DATABASE IF EXISTS $db;
CREATE DATABASE $db CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'packgest'@'localhost' IDENTIFIED BY 'packgest';
CREATE USER IF NOT EXISTS 'packgest'@'127.0.0.1' IDENTIFIED BY 'packgest';
GRANT ALL ON $db.* TO 'packgest'@'localhost';
GRANT ALL ON $db.* TO 'packgest'@'127.0.0.1';
GRANT SELECT ON mysql.proc TO 'packgest'@'localhost';
GRANT SELECT ON mysql.proc TO 'packgest'@'127.0.0.1';
SQL
for f in [0-9]*.sql; do
    $sudo mariadb "$db" < "$f"
done
echo "$db is ready on MariaDB"
