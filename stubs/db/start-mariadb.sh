#!/bin/bash
# Stand-in for the SQL Server the program expects (see stubs/SqlClient): starts a private MariaDB
# server for runs and tests, not the system service, then prepares it with setup-mariadb.sh.
# Data, socket and logs live in $SOFTPHONE_DB_DIR (default /tmp/softphone-mariadb); the server
# listens on 127.0.0.1:$SOFTPHONE_DB_PORT (default 3306). Run as root, inside the private network
# namespace the program and the tests run in:
#   unshare -n bash -c 'ip link set lo up; bash stubs/db/start-mariadb.sh && <program or tests>; bash stubs/db/stop-mariadb.sh'
set -euo pipefail
DIR="${SOFTPHONE_DB_DIR:-/tmp/softphone-mariadb}"
PORT="${SOFTPHONE_DB_PORT:-3306}"
SOCK="$DIR/mysqld.sock"
HERE="$(cd "$(dirname "$0")" && pwd)"

# ping answers 0 whenever a server is listening, even when it refuses the account.
on_socket() { mariadb-admin --no-defaults --socket="$SOCK" -uroot ping >/dev/null 2>&1; }
on_tcp() { mariadb-admin --no-defaults --protocol=tcp -h127.0.0.1 -P"$PORT" -uroot ping >/dev/null 2>&1; }

if on_socket; then
    # The socket file is seen from every network namespace, the TCP port only from the server's.
    if ! on_tcp; then
        echo "A MariaDB server of $DIR runs in another network namespace: stop it (stop-mariadb.sh) or set SOFTPHONE_DB_DIR" >&2
        exit 1
    fi
    echo "MariaDB already answers on 127.0.0.1:$PORT"
else
    mkdir -p "$DIR"
    if [ ! -d "$DIR/data/mysql" ]; then
        mariadb-install-db --no-defaults --user=root --datadir="$DIR/data" \
            --auth-root-authentication-method=socket --skip-test-db >"$DIR/install.log" 2>&1 \
            || { cat "$DIR/install.log" >&2; exit 1; }
    fi
    setsid mariadbd --no-defaults --user=root --datadir="$DIR/data" \
        --bind-address=127.0.0.1 --port="$PORT" --socket="$SOCK" \
        --pid-file="$DIR/mariadbd.pid" --log-error="$DIR/error.log" \
        --character-set-server=utf8mb4 --collation-server=utf8mb4_unicode_ci \
        </dev/null >/dev/null 2>&1 &
    for _ in $(seq 1 60); do
        on_socket && on_tcp && break
        sleep 0.5
    done
    if ! on_tcp; then
        echo "MariaDB did not start; see $DIR/error.log" >&2
        tail -n 20 "$DIR/error.log" >&2 || true
        exit 1
    fi
    echo "MariaDB started on 127.0.0.1:$PORT (socket $SOCK)"
fi

bash "$HERE/setup-mariadb.sh"
