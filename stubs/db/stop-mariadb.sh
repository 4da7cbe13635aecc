#!/bin/bash
# Stops the MariaDB server that start-mariadb.sh started (same $SOFTPHONE_DB_DIR). With --wipe
# the data folder is removed as well, so the next start begins empty.
set -uo pipefail
DIR="${SOFTPHONE_DB_DIR:-/tmp/softphone-mariadb}"
mariadb-admin --no-defaults --socket="$DIR/mysqld.sock" -uroot shutdown 2>/dev/null || true
if [ "${1:-}" = "--wipe" ]; then
    rm -rf "$DIR"
fi
