#!/usr/bin/env bash
# Setup script: installs Mono and MariaDB, starts MariaDB and loads db/TalriBex.sql.
set -e
cd "$(dirname "$0")/.."
if ! command -v mono-service >/dev/null || ! command -v mariadb >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mono-complete mono-4.0-service mariadb-server python3
fi
service mariadb start
mariadb -e "CREATE DATABASE IF NOT EXISTS TalriBex; CREATE USER IF NOT EXISTS 'talribex'@'%' IDENTIFIED BY 'talribex'; GRANT ALL ON TalriBex.* TO 'talribex'@'%';"
mariadb TalriBex < db/TalriBex.sql
