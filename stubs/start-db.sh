#!/bin/bash
# Start script of the stand-in database: the MariaDB server behind the System.Data.SqlServerCe
# replacement, on loopback, with the login it uses and the tables each part's .sdf file held.
# Running it again is harmless.
set -e
cd "$(dirname "$0")/.."
command -v mariadbd >/dev/null || { apt-get update; DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mariadb-server; }
# MySql.Data 6.9 can't connect to MariaDB 10.11 unless NULL collation ids are left out, also on a
# server that was started before.
printf '[mysqld]\nbind-address=127.0.0.1\nold_mode=NO_NULL_COLLATION_IDS\n' >/etc/mysql/mariadb.conf.d/99-sqlce.cnf
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb -e "SET GLOBAL old_mode = 'NO_NULL_COLLATION_IDS'"
mariadb -e "CREATE USER IF NOT EXISTS sqlce IDENTIFIED BY 'sqlce'; GRANT ALL ON *.* TO sqlce"
for f in */src/*.sql; do mariadb <"$f"; done
