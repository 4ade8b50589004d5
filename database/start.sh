#!/bin/bash
# Starts the MariaDB the parts use (127.0.0.1:53306, own folder ENTERPRISE_DB_DIR), creates the login sa,
# the databases named by DBName= / " /DB=" in the INIs (and the arguments) and loads schema.sql into each.
# Safe to run again: a running server is kept, users/databases/schema are only ensured.
set -e
here=$(cd "$(dirname "$0")" && pwd); repo=$(dirname "$here")
dir=${ENTERPRISE_DB_DIR:-/var/tmp/enterprise-db}
me=$(id -un); sock=$dir/mariadb.sock; cnf=$dir/my.cnf
mkdir -p "$dir"
cat > "$cnf" <<EOF
[mariadbd]
datadir=$dir/data
socket=$sock
pid-file=$dir/mariadb.pid
log-error=$dir/error.log
bind-address=127.0.0.1
port=53306
lower_case_table_names=1
character-set-server=utf8mb4
collation-server=utf8mb4_uca1400_as_ci
EOF
sql() { mariadb --defaults-file="$cnf" --socket="$sock" -u"$me" --default-character-set=utf8mb4 "$@"; }
if ! sql -e 'SELECT 1' >/dev/null 2>&1; then
  [ -d "$dir/data/mysql" ] || mariadb-install-db --defaults-file="$cnf" --user="$me" --skip-test-db >"$dir/install.log" 2>&1 ||
    { cat "$dir/install.log"; exit 1; }
  setsid mariadbd --defaults-file="$cnf" --user="$me" </dev/null >/dev/null 2>&1 &
  for i in $(seq 60); do sql -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
  sql -e 'SELECT 1' >/dev/null || { tail -20 "$dir/error.log"; exit 1; }
fi
for h in 127.0.0.1 localhost; do
  sql -e "CREATE USER IF NOT EXISTS 'sa'@'$h' IDENTIFIED BY 'NexT2026'; GRANT ALL PRIVILEGES ON *.* TO 'sa'@'$h' WITH GRANT OPTION;"
done
dbs=$( { find "$repo"/[0-9][0-9][0-9]_*/src "$repo"/tests \( -name bin -o -name obj \) -prune -o -type f -iname '*.ini' -print 2>/dev/null |
  while read -r f; do tr -d '\r' <"$f" | grep -oE 'DBName=.*|(^| )/DB=[^ ]*' | sed -E 's/^ ?(DBName|\/DB)=//; s/\..*//'; done
  printf '%s\n' "$@"; } | sed -E 's/[[:space:]]+$//' | grep -v '^$' | sort -fu)
for db in $dbs; do
  sql -e "CREATE DATABASE IF NOT EXISTS \`$db\`"
  sql "$db" <"$here/schema.sql"
  echo "database $db ready"
done
