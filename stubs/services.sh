#!/usr/bin/env bash
# Starts what the program needs here in place of SQL Server: MariaDB and the SQL Server stand-in
# (stubs/sqlserver), and makes the branch's database (ready902melrario) and the head office's
# (line 2 of src/importexport) from src/schema.sql when they are missing.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
if ! mariadb-admin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null
fi
mariadb -e "CREATE USER IF NOT EXISTS 'sqlstandin'@'127.0.0.1' IDENTIFIED BY 'sqlstandin';
            GRANT ALL ON *.* TO 'sqlstandin'@'127.0.0.1';"
headoffice=$(sed -n 2p "$root/src/importexport" | tr -d '\r')
for db in ready902melrario "$headoffice"; do
  if ! mariadb -e "USE \`$db\`" 2>/dev/null; then
    mariadb -e "CREATE DATABASE \`$db\`"
    mariadb "$db" < "$root/src/schema.sql"
  fi
done
if ! (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  dotnet build "$root/stubs/sqlserver" -nologo -v q
  nohup dotnet "$root/stubs/sqlserver/bin/Debug/net10.0/sqlserver.dll" > /tmp/sqlserver-standin.log 2>&1 &
  for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
