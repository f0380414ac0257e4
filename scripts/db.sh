#!/usr/bin/env bash
# Levanta MariaDB si hace falta y crea la base dada (por defecto "base") con src/schema.sql.
# Con "recrear" la borra antes; sin eso, una base que ya existe queda como esta.
set -euo pipefail
cd "$(dirname "$0")/.."
db="${1:-base}"
if ! mysqladmin ping --silent 2>/dev/null; then
  (service mariadb start || service mysql start) >/dev/null 2>&1 || { mkdir -p /run/mysqld; chown mysql /run/mysqld; (mysqld_safe >/dev/null 2>&1 &); }
  for _ in $(seq 30); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
[ "${2:-}" = recrear ] && mysql -e "DROP DATABASE IF EXISTS $db"
mysql -e "SELECT 1 FROM $db.empresa" >/dev/null 2>&1 && exit 0
mysql -e "CREATE DATABASE $db CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'base'@'127.0.0.1' IDENTIFIED BY 'base'; CREATE USER IF NOT EXISTS 'base'@'localhost' IDENTIFIED BY 'base';
  GRANT ALL ON $db.* TO 'base'@'127.0.0.1'; GRANT ALL ON $db.* TO 'base'@'localhost';"
mysql "$db" < src/schema.sql
