#!/bin/bash
# Starts the SQL Server stand-in: MariaDB (Debian's mariadb-server) behind stubs/TdsServer, which
# speaks TDS on 127.0.0.1:1433. Creates the database and the login, loads every db/*.sql file in name
# order, then starts the TDS server in the background and waits until port 1433 answers.
# Settings (environment): TDS_DATABASE (ALTALIO), TDS_USER (sa), TDS_PASSWORD (TdsStub.1).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
ROOT=$(cd "$HERE/../.." && pwd)
export TDS_DATABASE=${TDS_DATABASE:-ALTALIO} TDS_USER=${TDS_USER:-sa} TDS_PASSWORD=${TDS_PASSWORD:-TdsStub.1}
DLL="$ROOT/bin/TdsServer/TdsServer.dll"

start_mariadb() {
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld 2>/dev/null || true
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql >/dev/null
  # SQL Server's table names are case-insensitive; MariaDB's are so only with this setting.
  (setsid mysqld_safe --lower-case-table-names=1 >/dev/null 2>&1 &)
  for i in $(seq 60); do mariadb -uroot -e 'select 1' >/dev/null 2>&1 && return 0; sleep 1; done
  echo "MariaDB did not start" >&2; exit 1
}
if ! mariadb -uroot -e 'select 1' >/dev/null 2>&1; then start_mariadb; fi
if [ "$(mariadb -uroot -N -e 'select @@lower_case_table_names')" != 1 ]; then
  mariadb-admin -uroot shutdown; sleep 2; start_mariadb
fi
mariadb -uroot <<SQL
CREATE DATABASE IF NOT EXISTS \`$TDS_DATABASE\` CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$TDS_USER'@'localhost' IDENTIFIED BY '$TDS_PASSWORD';
CREATE USER IF NOT EXISTS '$TDS_USER'@'127.0.0.1' IDENTIFIED BY '$TDS_PASSWORD';
GRANT ALL ON *.* TO '$TDS_USER'@'localhost' WITH GRANT OPTION;
GRANT ALL ON *.* TO '$TDS_USER'@'127.0.0.1' WITH GRANT OPTION;
SQL

[ -f "$DLL" ] || dotnet build "$HERE/TdsServer.csproj" >/dev/null
shopt -s nullglob
FILES=("$ROOT"/db/*.sql)
if [ ${#FILES[@]} -gt 0 ]; then dotnet "$DLL" --load "$TDS_DATABASE" "${FILES[@]}"; fi

if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  (setsid nohup dotnet "$DLL" >/tmp/tdsserver.log 2>&1 &)
  for i in $(seq 60); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.5; done
fi
(exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null || { echo "TdsServer did not start (see /tmp/tdsserver.log)" >&2; exit 1; }
echo "SQL Server stand-in on 127.0.0.1:1433 (database $TDS_DATABASE, user $TDS_USER)"
