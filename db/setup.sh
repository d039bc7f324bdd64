#!/usr/bin/env bash
# Installs mono-devel and mariadb-server from Debian when they are missing, starts MariaDB on
# 127.0.0.1:3306 with old_mode=NO_NULL_COLLATION_IDS (MySql.Data 6.9.12 needs it), and makes the
# databases alrero and geocoder afresh from db/schema.sql, with the user alrero (password alrero).
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mariadb-server
fi
if mariadb-admin ping >/dev/null 2>&1; then
  mariadb -e "SET GLOBAL old_mode='NO_NULL_COLLATION_IDS'"
else
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  mariadbd --user=mysql --bind-address=127.0.0.1 --port=3306 --old-mode=NO_NULL_COLLATION_IDS >/tmp/mariadb.log 2>&1 &
  for _ in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "DROP DATABASE IF EXISTS alrero; DROP DATABASE IF EXISTS geocoder; CREATE DATABASE alrero;
  CREATE USER IF NOT EXISTS 'alrero'@'%' IDENTIFIED BY 'alrero';
  GRANT ALL ON alrero.* TO 'alrero'@'%'; GRANT ALL ON geocoder.* TO 'alrero'@'%';"
mariadb alrero < db/schema.sql
