#!/bin/sh
# Creates the program's MariaDB database and user and loads every db/*.sql in name order.
# Runs as the server's root account (socket login); MYSQL may name another client command.
set -e
cd "$(dirname "$0")"
MYSQL="${MYSQL:-mysql -uroot}"
for f in $(ls [0-9]*.sql | sort); do
    echo "db: loading $f"
    $MYSQL < "$f"
done
