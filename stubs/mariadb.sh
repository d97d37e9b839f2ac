#!/usr/bin/env bash
# Stand-in for the bank's SQL Server: MariaDB from Debian's packages, with its own data folder, on
# this machine's loopback (127.0.0.1:3306) only, without grant tables. Each database named on the
# command line (default: Mezan) is made anew from the bank's schema (stubs/mezan_schema.sql), the
# program's own tables (src/RMT_Schema.sql) and the seed (stubs/seed.sql).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
data=${MEZAN_DB_DIR:-/tmp/sellevik-mariadb}
sock=$data/mysqld.sock
if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
  if [ ! -d "$data/db/mysql" ]; then
    mkdir -p "$data/db"
    mariadb-install-db --no-defaults --datadir="$data/db" --user=root >"$data/install.log" 2>&1
  fi
  mariadbd --no-defaults --datadir="$data/db" --socket="$sock" --pid-file="$data/mysqld.pid" --user=root \
    --bind-address=127.0.0.1 --port=3306 --lower-case-table-names=1 --skip-grant-tables \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci --log-error="$data/error.log" >>"$data/error.log" 2>&1 &
  for _ in $(seq 60); do mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break; sleep 0.5; done
fi
for db in "${@:-Mezan}"; do
  mariadb --socket="$sock" -e "DROP DATABASE IF EXISTS \`$db\`; CREATE DATABASE \`$db\`"
  cat "$here/mezan_schema.sql" "$here/../src/RMT_Schema.sql" "$here/seed.sql" | mariadb --socket="$sock" --default-character-set=utf8mb4 "$db"
done
