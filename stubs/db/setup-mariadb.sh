#!/bin/bash
# Stand-in for the SQL Server the program expects (see stubs/SqlClient): applies setup.sql to the
# MariaDB server that start-mariadb.sh started (as root over its socket). Safe to run again.
set -euo pipefail
DIR="${SOFTPHONE_DB_DIR:-/tmp/softphone-mariadb}"
HERE="$(cd "$(dirname "$0")" && pwd)"
mariadb --no-defaults --socket="$DIR/mysqld.sock" -uroot <"$HERE/setup.sql"
echo "MariaDB prepared: database softphone, account softphone/softphone, almasaccounting.tblTamdid"
