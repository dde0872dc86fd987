#!/usr/bin/env bash
# Installs MariaDB when it is missing, starts a server of this project's own on
# 127.0.0.1:${COSTING_PORT:-3316} and loads db/schema.sql into database costing.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
data=${COSTING_DATA:-/tmp/costing-mariadb}
port=${COSTING_PORT:-3316}
sock=$data/mysqld.sock

if ! command -v mariadbd >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi

if ! mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1; then
  if [ ! -d "$data/mysql" ]; then
    mkdir -p "$data"
    mariadb-install-db --no-defaults --user=root --datadir="$data" --lower-case-table-names=1 >/dev/null
  fi
  nohup mariadbd --no-defaults --user=root --datadir="$data" --socket="$sock" \
    --pid-file="$data/mysqld.pid" --bind-address=127.0.0.1 --port="$port" \
    --lower-case-table-names=1 --sql-mode=NO_ENGINE_SUBSTITUTION >"$data/server.log" 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
fi

mariadb --socket="$sock" -uroot <<SQL
CREATE DATABASE IF NOT EXISTS costing;
CREATE USER IF NOT EXISTS 'costing'@'127.0.0.1' IDENTIFIED BY 'costing';
CREATE USER IF NOT EXISTS 'costing'@'localhost' IDENTIFIED BY 'costing';
GRANT ALL ON costing.* TO 'costing'@'127.0.0.1', 'costing'@'localhost';
SQL
mariadb --socket="$sock" -uroot costing <"$here/schema.sql"
