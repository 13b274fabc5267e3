#!/usr/bin/env bash
# Loads the project's database into MariaDB (db/README.md): creates it anew, named jallevio or $1, then
# runs tables/*.sql, procedures/*.sql and data/*.sql, each folder in name order. Needs a running
# MariaDB and root's socket login, as stubs/SqlServer/start.sh leaves them.
set -euo pipefail
cd "$(dirname "$0")"
shopt -s nullglob
name=${1:-jallevio}
mariadb -e "DROP DATABASE IF EXISTS \`$name\`; CREATE DATABASE \`$name\` CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci"
for file in tables/*.sql procedures/*.sql data/*.sql; do
  mariadb "$name" < "$file"
done
