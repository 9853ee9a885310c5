#!/usr/bin/env bash
# Starts the library's MariaDB on this machine (loopback only) in its own data folder,
# creates the database and its user, and loads the schema. Safe to run again: a running
# server is reused and the schema is loaded anew (its tables are dropped and made again).
# Settings (environment): GALTARIO_DB_NAME, GALTARIO_DB_USER, GALTARIO_DB_PASSWORD,
# GALTARIO_DB_PORT, GALTARIO_DB_DATA (the data folder).
set -euo pipefail

HERE="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
DB_NAME="${GALTARIO_DB_NAME:-galtario}"
DB_USER="${GALTARIO_DB_USER:-galtario}"
DB_PASSWORD="${GALTARIO_DB_PASSWORD:-galtario}"
DB_PORT="${GALTARIO_DB_PORT:-3306}"
DATA="${GALTARIO_DB_DATA:-/tmp/galtario-mariadb}"
SOCKET="$DATA/mysqld.sock"

if ! command -v mariadbd >/dev/null 2>&1; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi

SERVER_ARGS=(--defaults-file="$HERE/my.cnf" --datadir="$DATA/data" --socket="$SOCKET"
             --port="$DB_PORT" --pid-file="$DATA/mysqld.pid" --user="$(id -un)")
client() { mariadb --no-defaults --socket="$SOCKET" -u root "$@"; }

if ! client -e "SELECT 1" >/dev/null 2>&1; then
    mkdir -p "$DATA"
    if [ ! -d "$DATA/data/mysql" ]; then
        mariadb-install-db "${SERVER_ARGS[@]}" --auth-root-authentication-method=socket >"$DATA/install.log" 2>&1
    fi
    nohup mariadbd "${SERVER_ARGS[@]}" >"$DATA/server.log" 2>&1 &
    for _ in $(seq 1 60); do
        client -e "SELECT 1" >/dev/null 2>&1 && break
        sleep 0.5
    done
    client -e "SELECT 1" >/dev/null || { cat "$DATA/server.log"; exit 1; }
fi

client <<SQL
CREATE DATABASE IF NOT EXISTS \`$DB_NAME\`;
CREATE USER IF NOT EXISTS '$DB_USER'@'localhost' IDENTIFIED BY '$DB_PASSWORD';
CREATE USER IF NOT EXISTS '$DB_USER'@'127.0.0.1' IDENTIFIED BY '$DB_PASSWORD';
GRANT ALL PRIVILEGES ON \`$DB_NAME\`.* TO '$DB_USER'@'localhost';
GRANT ALL PRIVILEGES ON \`$DB_NAME\`.* TO '$DB_USER'@'127.0.0.1';
SQL
client "$DB_NAME" < "$HERE/schema.sql"
echo "MariaDB is up on 127.0.0.1:$DB_PORT, database $DB_NAME, user $DB_USER"
