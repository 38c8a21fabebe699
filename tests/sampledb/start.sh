#!/bin/bash
# Installs (once) and starts the sample database servers for the ODBC jobs, on loopback only:
# PostgreSQL on port 5433 and MariaDB on port 3307, both keeping their files in the folder $1
# (default /tmp/sampledb). Each gets a database "sample" filled from sample.sql beside this
# script. Runs as root. Exports nothing: prints, as shell assignments on stdout,
#   ODBCSYSINI    folder holding an odbcinst.ini with CommLog=0 (set it before the program starts)
#   TEST_PG_ODBC  ODBC connection string of the PostgreSQL sample database
#   TEST_MY_ODBC  ODBC connection string of the MariaDB sample database
# so that   eval "$(tests/sampledb/start.sh /tmp/sampledb)"   sets them. Stop with stop.sh.
set -e
D=${1:-/tmp/sampledb}
HERE=$(cd "$(dirname "$0")" && pwd)
PGBIN=/usr/lib/postgresql/15/bin

mkdir -p "$D/pg" "$D/mdb"

need=""
for p in unixodbc odbc-postgresql odbc-mariadb postgresql mariadb-server; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  echo "installing:$need" >&2
  apt-get update -qq >"$D/apt.log" 2>&1 || true
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >>"$D/apt.log" 2>&1 || { cat "$D/apt.log" >&2; exit 1; }
fi

# odbcinst.ini with the drivers' logging off (Debian's psqlodbc entry sets CommLog=1).
sed -e 's/^\(CommLog\s*=\s*\)1/\10/' /etc/odbcinst.ini > "$D/odbcinst.ini"
touch "$D/odbc.ini"

# ---- PostgreSQL ----
chown -R postgres:postgres "$D/pg"
chmod 755 "$D"
if [ ! -f "$D/pg/data/PG_VERSION" ]; then
  su postgres -c "$PGBIN/initdb -D $D/pg/data -U postgres -A trust -E UTF8 --locale=C.UTF-8" >"$D/initdb.log" 2>&1 ||
    { cat "$D/initdb.log" >&2; exit 1; }
fi
if ! su postgres -c "$PGBIN/pg_ctl -D $D/pg/data status" >/dev/null 2>&1; then
  su postgres -c "$PGBIN/pg_ctl -D $D/pg/data -l $D/pg/log -w -o '-p 5433 -k $D/pg -c listen_addresses=127.0.0.1' start" >/dev/null ||
    { cat "$D/pg/log" >&2; exit 1; }
fi
PSQL="$PGBIN/psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p 5433 -U postgres"
if [ -z "$($PSQL -d postgres -tAc "select 1 from pg_database where datname = 'sample'")" ]; then
  $PSQL -d postgres -c "create database sample encoding 'UTF8' template template0" >&2
fi
$PSQL -d sample -c "set client_min_messages = warning" -f "$HERE/sample.sql" >&2

# ---- MariaDB ----
MADMIN="mariadb-admin --no-defaults -uroot --socket=$D/mdb/sock"
if [ ! -d "$D/mdb/data/mysql" ]; then
  mariadb-install-db --no-defaults --user=root --datadir="$D/mdb/data" >/dev/null
fi
if ! $MADMIN ping >/dev/null 2>&1; then
  setsid mariadbd --no-defaults --user=root --datadir="$D/mdb/data" --socket="$D/mdb/sock" \
    --port=3307 --bind-address=127.0.0.1 --pid-file="$D/mdb/pid" --log-error="$D/mdb/err.log" \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci </dev/null >/dev/null 2>&1 &
  for i in $(seq 1 60); do
    $MADMIN ping >/dev/null 2>&1 && break
    sleep 0.5
  done
  $MADMIN ping >/dev/null
fi
MSQL="mariadb --no-defaults -uroot --socket=$D/mdb/sock --default-character-set=utf8mb4"
$MSQL -e "create database if not exists sample character set utf8mb4;
  create user if not exists 'sample'@'%' identified by 'sample';
  create user if not exists 'sample'@'localhost' identified by 'sample';
  grant all on sample.* to 'sample'@'%';
  grant all on sample.* to 'sample'@'localhost';"
$MSQL sample < "$HERE/sample.sql"

echo "ODBCSYSINI='$D'"
echo "TEST_PG_ODBC='Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5433;Database=sample;Uid=postgres;Pwd=;'"
echo "TEST_MY_ODBC='Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=sample;Uid=sample;Pwd=sample;'"
