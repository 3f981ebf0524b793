#!/usr/bin/env bash
# MariaDB host for the database source (provider mysql): installs mariadb-server, starts it on
# 127.0.0.1:3306 in the background and creates the test database and user. Idempotent.
# Database rm_source, user rm_test / password rm_test_pw (override with RM_DB_NAME/RM_DB_USER/RM_DB_PASSWORD).
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
DB="${RM_DB_NAME:-rm_source}"
DB_USER="${RM_DB_USER:-rm_test}"
DB_PASSWORD="${RM_DB_PASSWORD:-rm_test_pw}"

if ! dpkg -s mariadb-server >/dev/null 2>&1; then
    apt-get update
    apt-get install -y mariadb-server mariadb-client
fi

if ! mariadb-admin --protocol=socket ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld
    chown mysql:mysql /run/mysqld
    [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql --datadir=/var/lib/mysql >/dev/null
    setsid mariadbd-safe --user=mysql --bind-address=127.0.0.1 --port=3306 >/dev/null 2>&1 < /dev/null &
    for _ in $(seq 1 60); do
        mariadb-admin --protocol=socket ping >/dev/null 2>&1 && break
        sleep 1
    done
fi
mariadb-admin --protocol=socket ping >/dev/null

mariadb --protocol=socket <<SQL
CREATE DATABASE IF NOT EXISTS \`${DB}\`;
CREATE USER IF NOT EXISTS '${DB_USER}'@'localhost' IDENTIFIED BY '${DB_PASSWORD}';
CREATE USER IF NOT EXISTS '${DB_USER}'@'127.0.0.1' IDENTIFIED BY '${DB_PASSWORD}';
ALTER USER '${DB_USER}'@'localhost' IDENTIFIED BY '${DB_PASSWORD}';
ALTER USER '${DB_USER}'@'127.0.0.1' IDENTIFIED BY '${DB_PASSWORD}';
GRANT ALL PRIVILEGES ON \`${DB}\`.* TO '${DB_USER}'@'localhost';
GRANT ALL PRIVILEGES ON \`${DB}\`.* TO '${DB_USER}'@'127.0.0.1';
FLUSH PRIVILEGES;
SQL
echo "mariadb: 127.0.0.1:3306 database ${DB} user ${DB_USER}"
