#!/usr/bin/env bash
# Starts the stand-in for SQL Server and what it needs (README.md, "Starting"); safe to run again.
# Installs what a fresh machine lacks (as root), makes and trusts a certificate for localhost, starts
# MariaDB (lower_case_table_names=1, case-insensitive collation), creates the login sa, loads db/,
# then builds and starts the stand-in on 127.0.0.1:1433.
set -euo pipefail
cd "$(dirname "$0")/../.."
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

cert=/usr/local/share/ca-certificates/jallevio-localhost.crt
key=/etc/ssl/private/jallevio-localhost.key
conf=/etc/mysql/mariadb.conf.d/90-jallevio.cnf
log=/var/log/jallevio

need=()
command -v mariadbd >/dev/null 2>&1 || need+=(mariadb-server)
command -v cert-sync >/dev/null 2>&1 || need+=(ca-certificates-mono)
command -v openssl >/dev/null 2>&1 || need+=(openssl)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
mkdir -p "$log"

if [ ! -s "$cert" ] || [ ! -s "$key" ]; then
  mkdir -p "$(dirname "$cert")" "$(dirname "$key")"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost \
    -addext subjectAltName=DNS:localhost -keyout "$key" -out "$cert" 2>/dev/null
  update-ca-certificates >/dev/null # its hook runs cert-sync: Mono's store trusts it too
fi

printf '[mysqld]\nlower_case_table_names = 1\ncharacter-set-server = utf8mb4\ncollation-server = utf8mb4_general_ci\n' > "$conf"
up() { mariadb-admin ping --silent >/dev/null 2>&1; }
if up && [ "$(mariadb -Nse 'SELECT @@lower_case_table_names')" != 1 ]; then
  mariadb-admin shutdown
fi
if ! up; then
  install -d -o mysql -g root -m 755 /run/mysqld
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql >/dev/null
  setsid nohup mariadbd --user=mysql >>"$log/mariadb.log" 2>&1 </dev/null &
  for _ in $(seq 60); do up && break; sleep 0.5; done
  up || { echo "MariaDB did not start; see $log/mariadb.log" >&2; exit 1; }
fi
for host in localhost 127.0.0.1; do # the stand-in logs in over TCP with the client's login
  mariadb -e "CREATE OR REPLACE USER 'sa'@'$host' IDENTIFIED BY 'jallevio'; GRANT ALL PRIVILEGES ON *.* TO 'sa'@'$host'"
done
bash db/load.sh

answers() { (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; }
if ! answers; then
  dotnet build stubs/SqlServer -c Release -o stubs/SqlServer/bin/out >"$log/build.log" || { cat "$log/build.log"; exit 1; }
  setsid nohup dotnet stubs/SqlServer/bin/out/SqlServerStandIn.dll "$cert" "$key" >>"$log/sqlserver.log" 2>&1 </dev/null &
  echo $! > /run/jallevio-sqlserver.pid
  for _ in $(seq 60); do answers && break; sleep 0.5; done
  answers || { echo "The SQL Server stand-in did not start; see $log/sqlserver.log" >&2; exit 1; }
fi
echo "SQL Server stand-in on localhost,1433 (database jallevio, login sa)"
