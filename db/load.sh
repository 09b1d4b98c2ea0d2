#!/bin/sh
# Creates the program's MariaDB database and user (00_database.sql), then loads the program's own setup script,
# web/WFResources/Common/Setup/MySqlConnector.sql, batch by batch (a batch ends at a line GO), as the setup console
# (Configuration.aspx) runs it. Runs as the server's root account (socket login); MYSQL may name another client command.
set -e
cd "$(dirname "$0")"
MYSQL="${MYSQL:-mysql -uroot}"
echo "db: loading 00_database.sql"
$MYSQL < 00_database.sql
echo "db: loading MySqlConnector.sql"
{ echo 'DELIMITER ;;'; sed 's/^[[:space:]]*GO[[:space:]]*$/;;/' ../web/WFResources/Common/Setup/MySqlConnector.sql; } | $MYSQL dratavia
