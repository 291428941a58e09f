#!/usr/bin/env bash
# Starts the SQL Server stand-in: MariaDB in sql_mode MSSQL, with the source database
# (RecoSource, from stubs/source.sql) and the destination database (RecoDest, from
# stubs/destination.sql) that the converter talks to over ODBC (see stubs/odbc/).
#
# Run as root. Idempotent: starts MariaDB only when it is not answering, sets the global
# sql_mode on every run, and creates databases and accounts only when they are missing.
#   RECORDER@localhost, password <password>   all privileges on RecoSource
#   <OS user running this>@localhost          no password: unix_socket, or empty password over
#                                             TCP from localhost (see below); all privileges
set -euo pipefail

here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
log="$(mktemp)"
trap 'rm -f "$log"' EXIT

die() {
    echo "sqlserver.sh: $*" >&2
    if [ -s "$log" ]; then tail -n 20 "$log" >&2; fi
    exit 1
}

ping_db() { mariadb-admin --silent ping >/dev/null 2>&1; }
sql() { mariadb --batch --skip-column-names -e "$1"; }

# --- start MariaDB when it is not running -------------------------------------------------
if ! ping_db; then
    mkdir -p /run/mysqld
    chown mysql:mysql /run/mysqld 2>/dev/null || true
    if [ ! -d /var/lib/mysql/mysql ]; then
        mariadb-install-db --user=mysql --datadir=/var/lib/mysql >>"$log" 2>&1 \
            || die "mariadb-install-db failed"
    fi
    if ! service mariadb start >>"$log" 2>&1; then
        # No usable init script: run the server directly in the background.
        nohup mysqld_safe --user=mysql >>"$log" 2>&1 </dev/null &
    fi
    for _ in $(seq 1 60); do
        ping_db && break
        sleep 1
    done
    ping_db || die "MariaDB did not answer within 60 seconds"
fi

# --- SQL Server dialect for every new session ---------------------------------------------
sql "SET GLOBAL sql_mode='MSSQL'" || die "could not set sql_mode"

# --- databases, created only when missing --------------------------------------------------
create_db() {
    local db="$1" file="$2"
    if [ -n "$(sql "SHOW DATABASES LIKE '$db'")" ]; then
        return 0
    fi
    sql "CREATE DATABASE $db" || die "could not create $db"
    if ! mariadb "$db" <"$file" >>"$log" 2>&1; then
        sql "DROP DATABASE $db" >/dev/null 2>&1 || true
        die "loading $file into $db failed"
    fi
}
create_db RecoSource "$here/source.sql"
create_db RecoDest "$here/destination.sql"

# --- accounts ------------------------------------------------------------------------------
sql "CREATE USER IF NOT EXISTS 'RECORDER'@'localhost' IDENTIFIED BY '<password>';
     GRANT ALL PRIVILEGES ON RecoSource.* TO 'RECORDER'@'localhost';" \
    || die "could not create RECORDER"

# Trusted_Connection: the OS user gets in with no password. Over the local socket that is
# unix_socket (Debian's root@localhost already has it). MariaDB Connector/ODBC, however, always
# connects over TCP unless the connection string names a Socket, so a DSN-less
# "Driver={SQL Server};Server=localhost;...;Trusted_Connection=Yes" arrives over 127.0.0.1 with
# the OS user name and no password. To let that in, the account also accepts an empty password,
# from localhost only (the server listens on 127.0.0.1 only). Stand-in use only: any local
# process can then log in as that account. Someone who ran this through sudo gets the same.
for u in "$(id -un)" "${SUDO_USER:-}"; do
    [ -n "$u" ] || continue
    case "$u" in *[!A-Za-z0-9_.-]*) die "unsupported user name: $u" ;; esac
    if [ "$(sql "SHOW CREATE USER '$u'@'localhost'" 2>/dev/null)" \
         != "CREATE USER \"$u\"@\"localhost\" IDENTIFIED VIA unix_socket OR mysql_native_password" ]; then
        sql "CREATE USER IF NOT EXISTS '$u'@'localhost' IDENTIFIED VIA unix_socket;
             ALTER USER '$u'@'localhost' IDENTIFIED VIA unix_socket OR mysql_native_password USING '';" \
            >/dev/null || die "could not set up $u@localhost"
    fi
    if [ "$u" != root ]; then
        sql "GRANT ALL PRIVILEGES ON *.* TO '$u'@'localhost'" || die "could not grant to $u@localhost"
    fi
done

echo "SQL Server stand-in ready: MariaDB (sql_mode MSSQL) with RecoSource and RecoDest."
