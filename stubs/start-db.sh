#!/usr/bin/env bash
# Stand-in for the practice database's SQL Server: starts MariaDB on this machine (installing it
# with apt-get where it is missing; run as root), then creates the database khpractice and its
# user khuser anew and loads stubs/schema.sql into it.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start
mariadb <<'SQL'
DROP DATABASE IF EXISTS khpractice;
CREATE DATABASE khpractice;
CREATE USER IF NOT EXISTS 'khuser'@'%' IDENTIFIED BY 'khpass';
GRANT ALL ON khpractice.* TO 'khuser'@'%';
SQL
mariadb khpractice < schema.sql
