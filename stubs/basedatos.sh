#!/usr/bin/env bash
# Stand-in for the SQL Server that the application runs on: a local MariaDB from Debian's
# packages, run as root on a Unix socket with no networking (no TCP port, no IP address) and
# with sql_mode MSSQL, so that the given SQL's [bracketed] names read as names. It creates the
# database samm and loads db/samm.sql and the example's data; run again while the server
# runs, it reloads them. The data layer's default connection string points at its socket.
set -euo pipefail
raiz=$(cd "$(dirname "$0")/.." && pwd)
dir=/tmp/samm_basedatos
sock=$dir/mysqld.sock
if [ ! -x /usr/sbin/mariadbd ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
  if [ ! -d "$dir/datos/mysql" ]; then
    mkdir -p "$dir/datos"
    mariadb-install-db --user=root --datadir="$dir/datos" >/dev/null 2>&1
  fi
  setsid nohup /usr/sbin/mariadbd --user=root --datadir="$dir/datos" --socket="$sock" \
    --skip-networking --pid-file="$dir/mariadbd.pid" --log-error="$dir/error.log" \
    --sql-mode=MSSQL >/dev/null 2>&1 < /dev/null &
  for _ in $(seq 60); do
    mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb --socket="$sock" -e "DROP DATABASE IF EXISTS samm; CREATE DATABASE samm;
  CREATE USER IF NOT EXISTS samm@localhost IDENTIFIED BY 'samm';
  GRANT ALL ON samm.* TO samm@localhost;"
cat "$raiz/db/samm.sql" "$raiz/examples/ejemplo/datos.sql" | mariadb --socket="$sock" samm
echo "basedatos: samm loaded on $sock"
