#!/usr/bin/env bash
# Installs and starts MariaDB when it is not running, loads the schema into a fresh dl54 database,
# then builds and runs the tests. Run from the project root: bash tests/run.sh
set -euo pipefail
cd "$(dirname "$0")/.."
SUDO=$([ "$(id -u)" = 0 ] || echo sudo)
if ! mysqladmin ping >/dev/null 2>&1; then
  if ! command -v mariadbd >/dev/null 2>&1; then
    $SUDO apt-get update
    DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y mariadb-server fonts-dejavu-core
  fi
  printf '[mysqld]\nlower_case_table_names=1\n' | $SUDO tee /etc/mysql/mariadb.conf.d/99-dl54.cnf >/dev/null
  $SUDO service mariadb start
fi
$SUDO mariadb -e "DROP DATABASE IF EXISTS dl54; CREATE DATABASE dl54 CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'dl54'@'localhost' IDENTIFIED BY 'dl54'; GRANT ALL ON dl54.* TO 'dl54'@'localhost';"
$SUDO mariadb dl54 < src/DL54_Schema.sql
dotnet test tests
