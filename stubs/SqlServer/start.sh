#!/usr/bin/env bash
# Starts the SQL Server stand-in and the MariaDB behind it, from a new machine on: installs mariadb-server
# when it is missing, starts MariaDB, creates the database and the stand-in's login, loads db/schema.sql
# when it is new or changed (which empties the database), builds and starts the stand-in in the background,
# and returns once it answers. Run again, it keeps the data and what is already running.
set -euo pipefail
export PATH="$PATH:/usr/sbin:/sbin"
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
port=$(sed -n 's/.*key="Port" value="\([0-9]*\)".*/\1/p' "$here/App.config")
state="$here/obj"
mkdir -p "$state"

if ! dpkg -s mariadb-server >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi

if ! mariadb -e "SELECT 1" >/dev/null 2>&1; then
  service mariadb start >/dev/null
fi

mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS accounting;
CREATE USER IF NOT EXISTS 'standin'@'127.0.0.1' IDENTIFIED BY 'standin';
GRANT ALL PRIVILEGES ON accounting.* TO 'standin'@'127.0.0.1';
SQL

schema="$root/db/schema.sql"
if [ -f "$schema" ] && ! sha256sum --status -c "$state/schema.sha256" 2>/dev/null; then
  mariadb accounting < "$schema"
  sha256sum "$schema" > "$state/schema.sha256"
  echo "Loaded $schema into MariaDB's database accounting."
fi

if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  dotnet build "$here/SqlServerStandIn.vbproj" -nologo -v q -o "$state/run" >/dev/null
  nohup dotnet "$state/run/SqlServerStandIn.dll" > "$state/standin.log" 2>&1 &
  for _ in $(seq 1 120); do
    (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
    sleep 0.5
  done
  (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null || { cat "$state/standin.log"; exit 1; }
fi

echo "SQL Server stand-in up on 127.0.0.1:$port."
echo "To stop it and MariaDB: pkill -f SqlServerStandIn.dll; service mariadb stop"
