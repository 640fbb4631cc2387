#!/usr/bin/env bash
# Starts the POS database stand-in: a private MariaDB server from Debian's packages (its own data
# folder, loopback only), with the database loaded from pos-schema.sql and sample-data.sql when it
# is missing. A second run reuses the running server. Prints the connection string on stdout.
# Settings: PREGEN_DB_PORT (3307), PREGEN_DB_DIR (/tmp/pregen-mariadb), PREGEN_DB_NAME (pos).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${PREGEN_DB_PORT:-3307}
dir=${PREGEN_DB_DIR:-/tmp/pregen-mariadb}
db=${PREGEN_DB_NAME:-pos}
sock=$dir/mysqld.sock

if ! command -v mariadbd >/dev/null 2>&1; then
  { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server; } >&2
fi
client() { mariadb --no-defaults --socket="$sock" -uroot "$@"; }

if ! client -e 'SELECT 1' >/dev/null 2>&1; then
  mkdir -p "$dir"
  if [ ! -d "$dir/data/mysql" ]; then
    mariadb-install-db --no-defaults --datadir="$dir/data" --user="$(id -un)" >"$dir/install.log" 2>&1
  fi
  setsid mariadbd --no-defaults --datadir="$dir/data" --socket="$sock" --port="$port" --bind-address=127.0.0.1 \
    --lower_case_table_names=1 --skip-name-resolve --user="$(id -un)" --pid-file="$dir/mysqld.pid" \
    --log-error="$dir/server.log" </dev/null >/dev/null 2>&1 &
  for _ in $(seq 60); do client -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
  client -e 'SELECT 1' >/dev/null
  client -e "CREATE USER IF NOT EXISTS 'pregen'@'127.0.0.1' IDENTIFIED BY 'pregen'; GRANT ALL ON *.* TO 'pregen'@'127.0.0.1';"
fi

if [ -z "$(client -N -e "SHOW DATABASES LIKE '$db'")" ]; then
  client -e "CREATE DATABASE \`$db\`"
  client "$db" <"$here/pos-schema.sql"
  client "$db" <"$here/sample-data.sql"
fi
echo "Server=127.0.0.1;Port=$port;Database=$db;User Id=pregen;Password=pregen;SslMode=Disabled"
