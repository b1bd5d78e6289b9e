#!/usr/bin/env bash
# Starts the stand-ins that tests and example use (run as root): MariaDB (Debian's init script),
# the database and login `jalbenor` (password `jalbenor`), then the SQL Server stand-in on
# 127.0.0.1:${SQLSERVER_PORT:-1433}, in the background; waits until it accepts connections.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${SQLSERVER_PORT:-1433}
mariadb-admin ping >/dev/null 2>&1 || /etc/init.d/mariadb start >/dev/null
mariadb -e "CREATE DATABASE IF NOT EXISTS jalbenor;
  CREATE USER IF NOT EXISTS 'jalbenor'@'%' IDENTIFIED BY 'jalbenor';
  CREATE USER IF NOT EXISTS 'jalbenor'@'localhost' IDENTIFIED BY 'jalbenor';
  GRANT ALL ON jalbenor.* TO 'jalbenor'@'%';
  GRANT ALL ON jalbenor.* TO 'jalbenor'@'localhost';"
if ! (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null; then
    dotnet build "$here/SqlServer" -c Release -v q -nologo -o "$here/SqlServer/bin/out" >/dev/null
    SQLSERVER_PORT=$port nohup dotnet "$here/SqlServer/bin/out/SqlServer.dll" >"$here/SqlServer/bin/standin.log" 2>&1 &
    for _ in $(seq 60); do
        (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null && break
        sleep 1
    done
fi
(exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null || { echo "SQL Server stand-in did not start" >&2; exit 1; }
