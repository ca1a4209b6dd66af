#!/usr/bin/env bash
# Starts the stand-ins of the servers that NFEImp's callers have, each only when it isn't running:
# MariaDB on 127.0.0.1 for the SQL Server the code queries (own data folder, root password
# "nfeimp", schema of src/schema.sql loaded), and CUPS with the cups-pdf printer "PDF" for a
# printer: what it prints lands as a PDF in ~/PDF.
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
dados=${NFEIMP_DADOS:-/tmp/nfeimp-mariadb}
sql() { mariadb -h127.0.0.1 -uroot -pnfeimp "$@"; }
if ! sql -e "SELECT 1" >/dev/null 2>&1; then
  if [ ! -d "$dados/mysql" ]; then
    mkdir -p "$dados"
    mariadb-install-db --user=root --datadir="$dados" >"$dados/install.log" 2>&1
    novo=1
  fi
  mariadbd --user=root --datadir="$dados" --socket="$dados/mysqld.sock" --pid-file="$dados/mysqld.pid" \
    --bind-address=127.0.0.1 --port=3306 --lower-case-table-names=1 >"$dados/mysqld.log" 2>&1 &
  for i in $(seq 60); do mariadb-admin --socket="$dados/mysqld.sock" ping >/dev/null 2>&1 && break; sleep 1; done
  if [ -n "${novo:-}" ]; then
    mariadb --socket="$dados/mysqld.sock" -uroot -e "ALTER USER root@localhost IDENTIFIED BY 'nfeimp'; FLUSH PRIVILEGES;"
  fi
fi
sql < "$top/src/schema.sql"
lpstat -r 2>/dev/null | grep -q "is running" || cupsd
for i in $(seq 30); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd -E
