#!/bin/bash
# Starts the MariaDB server that stands in for the ElriTec SQL Server database (the OLE DB stand-in
# in stubs/OleDb talks to it). Its own data directory is initialised with lower_case_table_names=1,
# the server listens on 127.0.0.1:$ELRITEC_DB_PORT (3306) with its socket in that directory, and
# database $1 (elritec) with user elritec/elritec is created and, when it has no tables yet, loaded
# from 001_MiraTec/src/ElriTec.sql. Safe to run again. If another MariaDB (the distro service) holds
# the port, it is stopped first.
# Usage: start-db.sh [database]     Env: ELRITEC_DB_DIR (/tmp/elritec-db), ELRITEC_DB_PORT (3306)
set -e
DB=${1:-elritec}
DIR=${ELRITEC_DB_DIR:-/tmp/elritec-db}
PORT=${ELRITEC_DB_PORT:-3306}
SQL="$(cd "$(dirname "$0")/../.." && pwd)/001_MiraTec/src/ElriTec.sql"
SOCK=$DIR/mariadb.sock
RUNAS=$(id -un); [ "$RUNAS" = root ] && RUNAS=mysql
CLIENT="mariadb --no-defaults --socket=$SOCK -u $(id -un)"

mkdir -p "$DIR"
cat > "$DIR/my.cnf" <<CNF
[mysqld]
datadir=$DIR/data
socket=$SOCK
port=$PORT
bind-address=127.0.0.1
lower_case_table_names=1
pid-file=$DIR/mariadbd.pid
log-error=$DIR/error.log
user=$RUNAS
CNF
[ "$RUNAS" = mysql ] && chown -R mysql: "$DIR"

if [ ! -d "$DIR/data/mysql" ]; then
  mariadb-install-db --defaults-file="$DIR/my.cnf" --skip-test-db >"$DIR/install.log" 2>&1 \
    || { cat "$DIR/install.log"; exit 1; }
fi

if ! $CLIENT -e 'select 1' >/dev/null 2>&1; then
  if (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then
    echo "Port $PORT is taken; stopping the distro MariaDB service."
    systemctl stop mariadb 2>/dev/null || service mariadb stop || true
    sleep 2
  fi
  setsid mariadbd --defaults-file="$DIR/my.cnf" </dev/null >/dev/null 2>&1 &
  for i in $(seq 60); do $CLIENT -e 'select 1' >/dev/null 2>&1 && break; sleep 0.5; done
  $CLIENT -e 'select 1' >/dev/null || { tail -20 "$DIR/error.log"; exit 1; }
fi

$CLIENT <<SQL
CREATE DATABASE IF NOT EXISTS \`$DB\` CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'elritec'@'localhost' IDENTIFIED BY 'elritec';
CREATE USER IF NOT EXISTS 'elritec'@'%' IDENTIFIED BY 'elritec';
GRANT ALL ON \`$DB\`.* TO 'elritec'@'localhost';
GRANT ALL ON \`$DB\`.* TO 'elritec'@'%';
SQL
if [ -z "$($CLIENT -N -e "show tables from \`$DB\` like 'contact'")" ]; then
  $CLIENT "$DB" < "$SQL"
  echo "Loaded $SQL into $DB."
fi
echo "MariaDB for ElriTec: 127.0.0.1:$PORT, socket $SOCK, database $DB, user elritec/elritec."
