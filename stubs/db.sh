#!/usr/bin/env bash
# Stand-in for the SQL Server of the host program: installs MariaDB when it is missing, starts a
# server of its own on 127.0.0.1 (port MRP_DB_PORT, default 3307; data in MRP_DB_DIR, default
# /tmp/mrp-db) and creates the database MRP_DB_NAME (default mrp) afresh from src/schema.sql.
set -euo pipefail
port=${MRP_DB_PORT:-3307}
dir=${MRP_DB_DIR:-/tmp/mrp-db}
db=${MRP_DB_NAME:-mrp}
root=$(cd "$(dirname "$0")/.." && pwd)
export PATH="$PATH:/usr/sbin"
if ! command -v mariadbd >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
client=(mariadb --no-defaults --socket="$dir/sock" -u root)
if ! "${client[@]}" -e 'SELECT 1' >/dev/null 2>&1; then
  if [ ! -d "$dir/data/mysql" ]; then
    mkdir -p "$dir/data"
    mariadb-install-db --no-defaults --user=root --datadir="$dir/data" --lower-case-table-names=1 \
      --auth-root-authentication-method=normal >/dev/null
  fi
  mariadbd --no-defaults --user=root --datadir="$dir/data" --socket="$dir/sock" --port="$port" \
    --bind-address=127.0.0.1 --lower-case-table-names=1 --pid-file="$dir/pid" --log-error="$dir/err.log" >/dev/null 2>&1 &
  for _ in $(seq 60); do "${client[@]}" -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
fi
"${client[@]}" -e "DROP DATABASE IF EXISTS $db; CREATE DATABASE $db;
  CREATE USER IF NOT EXISTS mrp@'127.0.0.1' IDENTIFIED BY 'mrp'; GRANT ALL ON *.* TO mrp@'127.0.0.1';"
"${client[@]}" "$db" < "$root/src/schema.sql"
